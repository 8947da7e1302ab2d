Option Compare Text

Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session


    Private Sub Vara_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' strProgress names the current step, so the catch block can report where Load failed.
        Dim strProgress As String = "Starting"

        Try
            ' The handler is attached to the ComboBox hosted inside the tool-strip item, because
            ' the commit event is raised by that inner control.
            AddHandler txtBandwidth.ComboBox.SelectionChangeCommitted, AddressOf txtBandwidth_SelectionChangeCommitted
            Cursor = Cursors.WaitCursor
            blnActive = True
            blnFormClosing = False
            ' The TNC menu stays disabled until the startup tick finishes launching the TNC.
            mnuVara.Enabled = False
            mnuChannelSelection.Enabled = False
            mnuStop.Enabled = False

            strProgress = "Disable Start"
            EnableStart(False)

            strProgress = "Set TNC type"
            ' Vara is the default. A session name starting with "Mercury HF", "Ultra HF" or "Vara FM"
            ' switches to that TNC's own settings section and default program path.
            strTNCname = "Vara"
            strVaraProgramFile = objINIFile.GetString("Vara TNC", "Vara Program File", "C:\VARA\Vara.exe")

            If strCurrentSession.StartsWith("Mercury HF") Then
                strTNCname = "Mercury"
                strVaraProgramFile = objINIFile.GetString(strTNCname & " TNC", "Mercury Program File", "C:\Mercury\Mercury.exe")
            ElseIf strCurrentSession.StartsWith("Ultra HF") Then
                strTNCname = "Ultra"
                strVaraProgramFile = objINIFile.GetString(strTNCname & " TNC", "Ultra Program File", "C:\Project-Ultra\ultra_tnc.exe")
            ElseIf strCurrentSession.StartsWith("Vara FM") Then
                strTNCname = "Vara FM"
                strVaraProgramFile = objINIFile.GetString(strTNCname & " TNC", "Vara Program File", "C:\VARA FM\VaraFM.exe")
            End If

            strProgress = "Enable/disable menu items"
            ' The ending of the session name picks the mode. Tortatra and Radio-only behave the
            ' same here; Post Office drops auto-connect and best-channel; P2P hides bearing and
            ' quality.
            If strCurrentSession.EndsWith(" Tortatra") Or strCurrentSession.EndsWith(" Radio-only") Then
                blnPeerToPeer = False
                mnuAutomaticConnection.Enabled = True
                mnuBestChan.Enabled = True
                mnuForecast.Enabled = True
                mnuChannelSelection.Enabled = True
                mnuMap.Enabled = True
                txtBandwidth.DropDownStyle = ComboBoxStyle.Simple
            ElseIf strCurrentSession.EndsWith("HF SOLRITRA Post Office") Then
                blnPeerToPeer = False
                mnuAutomaticConnection.Enabled = False
                mnuBestChan.Enabled = False
                mnuForecast.Enabled = True
                mnuChannelSelection.Enabled = True
                mnuMap.Enabled = True
                txtBandwidth.DropDownStyle = ComboBoxStyle.Simple
            ElseIf strCurrentSession.EndsWith(" P2P") Then
                blnPeerToPeer = True
                mnuAutomaticConnection.Enabled = False
                mnuBestChan.Enabled = False
                mnuForecast.Enabled = False
                mnuChannelSelection.Enabled = False
                mnuMap.Enabled = False
                lblBearing.Visible = False
                txtBearing.Visible = False
                lblQuality.Visible = False
                txtQuality.Visible = False
            Else
                ' An unrecognised session name closes the form. The close is posted with
                ' BeginInvoke so it runs after Load has returned, and the rest of the set-up is
                ' skipped.
                BeginInvoke(New MethodInvoker(Sub()
                                                  Me.Close()
                                              End Sub))
                Exit Sub
            End If

            Me.Text = Me.Text.Replace("Vara", strTNCname)
            ' The path is made absolute, so a relative setting resolves against the current
            ' directory. An invalid path throws, which is caught below.
            strVaraProgramFile = Path.GetFullPath(strVaraProgramFile)

            If blnDistanceMiles Then
                lblDistance.Text = "Range (mi)"
            Else
                lblDistance.Text = "Range (km)"
            End If
            ShowDistanceField()

            VaraLog(strTNCname, "", True)
            VaraLog(strTNCname, "---  Starting " & strTNCname & " Session  ---", True)
            lblStatus.Text = "Initializing the " & strTNCname & " Session..."

            strProgress = "Set session window and colors"
            SetSessionWindow(Me, "Vara HF", 775, 400)
            SetTextFontAndColors(txtVaraSession, True)

            strProgress = "Setup favorite channels"
            SetupFavoriteChannelList()

            strProgress = "Set up best channels"
            LoadBestChannels()

            strProgress = "Set text field values"
            ' Non-P2P sessions restore the saved callsign, frequency, bandwidth, bearing and range
            ' only when blnRememberFrequency is set. P2P sessions always restore their own set of
            ' keys.
            If blnPeerToPeer = False Then
                intVaraBandwidth = objINIFile.GetInteger(CallsignAndQualifier, "Vara SELSALOR Bandwidth", 2750)
                If intVaraBandwidth <= 0 Then intVaraBandwidth = 2750
                If blnRememberFrequency Then
                    txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Vara SELSALOR Remote Callsign", "")
                    txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Vara SELSALOR Center Frequency", "0.000")
                    intVaraChannelBandwidth = objINIFile.GetInteger(CallsignAndQualifier, "Vara SELSALOR Channel Bandwidth", 0)
                    ' The box shows the saved channel bandwidth capped at the maximum. For
                    ' example, a saved 2750 with a maximum of 2300 shows 2300, while a saved 0
                    ' shows the maximum itself.
                    If intVaraChannelBandwidth > 0 Then
                        Dim intTemp As Integer
                        intTemp = intVaraChannelBandwidth
                        If intTemp > intVaraBandwidth Then intTemp = intVaraBandwidth
                        txtBandwidth.Text = intTemp.ToString
                    Else
                        txtBandwidth.Text = intVaraBandwidth.ToString
                    End If
                    txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Vara SELSALOR Bearing", "")
                    ' A blank saved bearing or range falls back to a lookup by the remote
                    ' callsign.
                    If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                    txtDistance.Text = objINIFile.GetString(CallsignAndQualifier, "Vara SELSALOR Range", "")
                    If txtDistance.Text = "" Then txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
                End If
                mnuAutomaticConnection.Enabled = True
                mnuBestChan.Enabled = True
                If blnPostOfficeSession = False Then
                    txtBandwidth.Width = 40
                End If
            Else
                txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Vara P2P Remote Callsign", "")
                txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Vara P2P Center Frequency", "0.000")

                txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Vara P2P Bearing", "")
                txtDistance.Text = objINIFile.GetString(CallsignAndQualifier, "Vara P2P Range", "")
                intVaraBandwidth = objINIFile.GetInteger(CallsignAndQualifier, "Vara P2P Bandwidth", 2750)
                If intVaraBandwidth <= 0 Then intVaraBandwidth = 2750
                ' The P2P channel bandwidth defaults to the P2P maximum that was just read, so the
                ' box always shows a number.
                intVaraChannelBandwidth = objINIFile.GetInteger(CallsignAndQualifier, "Vara P2P Channel Bandwidth", intVaraBandwidth)
                txtBandwidth.Text = intVaraChannelBandwidth.ToString

                mnuAutomaticConnection.Enabled = False
                mnuBestChan.Enabled = False
            End If

            strProgress = "Check bandwidth parameters"
            ' A zero or negative saved maximum is replaced with 2750 Hz.
            If intVaraBandwidth <= 0 Then intVaraBandwidth = 2750

            strProgress = "Set bearing and path quality"
            ' When the bearing is still empty, both the bearing and the range are looked up again.
            ' The range is overwritten even if it had a saved value.
            If txtBearing.Text = "" Then
                txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
            End If
            ' Path quality is looked up from the remote callsign and the center frequency text
            ' together.
            SetPathQuality(LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))

            strProgress = "Get Vara IP address and port"
            ' Get parameters
            Select Case strTNCname
                Case "Vara"
                    ' Each TNC keeps its own port and address. The command port is kept within
                    ' 2000 to 32000 with 8300 as the default, and the data port is always the next
                    ' one, for example 8300 and 8301.
                    intVaraCommandPort = GetBoundedINIInteger("Vara TNC", "TCP Port", 8300, 2000, 32000)
                    intVaraDataPort = intVaraCommandPort + 1
                    strVaraTNCAddress = objINIFile.GetString("Vara TNC", "TNC Address", "127.0.0.1")
                Case "Mercury"
                    intVaraCommandPort = GetBoundedINIInteger("Mercury TNC", "TCP Port", 8300, 2000, 32000)
                    intVaraDataPort = intVaraCommandPort + 1
                    strVaraTNCAddress = objINIFile.GetString("Mercury TNC", "TNC Address", "127.0.0.1")
                Case "Ultra"
                    intVaraCommandPort = GetBoundedINIInteger("Ultra TNC", "TCP Port", 8300, 2000, 32000)
                    intVaraDataPort = intVaraCommandPort + 1
                    strVaraTNCAddress = objINIFile.GetString("Ultra TNC", "TNC Address", "127.0.0.1")
                Case "Vara FM"
                    intVaraCommandPort = GetBoundedINIInteger("Vara FM TNC", "TCP Port", 8300, 2000, 32000)
                    intVaraDataPort = intVaraCommandPort + 1
                    strVaraTNCAddress = objINIFile.GetString("Vara FM TNC", "TNC Address", "127.0.0.1")
            End Select
            ' The launch, log and compression flags always come from the "Vara TNC" section,
            ' whichever TNC is selected.
            blnAutoLaunchVara = objINIFile.GetBoolean("Vara TNC", "Auto Launch Vara", True)
            blnLaunchVaraShowTNC = objINIFile.GetBoolean("Vara TNC", "Launch Vara Show TNC", False)
            blnVaraLog = objINIFile.GetBoolean("Vara TNC", "Log Vara commands", False)
            blnVaraCompression = objINIFile.GetBoolean("Vara TNC", "Enable Compression", True)
            ' Vara FM launches from its own section, as VaraFMSetup saves it, with its auto-connect keys.
            If strTNCname = "Vara FM" Then
                blnAutoLaunchVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Auto Launch Vara FM", True)
                blnLaunchVaraFMShowTNC = objINIFile.GetBoolean("Vara FM TNC", "Launch Vara FM Show TNC", False)
                blnAutoLaunchVara = blnAutoLaunchVaraFM
                blnLaunchVaraShowTNC = blnLaunchVaraFMShowTNC
                strAutoConnectVaraFM = objINIFile.GetString(CallsignAndQualifier, "Vara FM " & If(blnPeerToPeer, "P2P", "SELSALOR") & " AutoConnect", "")
                blnCallIfPendingVaraFM = objINIFile.GetBoolean(CallsignAndQualifier, "Vara FM " & If(blnPeerToPeer, "P2P", "SELSALOR") & " Call If Pending", False)
            End If

            intAutoConnectInterval = objINIFile.GetInteger(CallsignAndQualifier, "Vara Auto-connect Interval", 0)
            dttLastAutoConnect = objINIFile.GetDateTime(CallsignAndQualifier, "Vara Last Auto-connect", #12:00:00 AM#)

            blnVaraMorseIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier, "Morse ID", True)
            ' For ham users the Morse ID is always on, whatever the saved setting says.
            If blnHamUser Then blnVaraMorseIdEnabled = True

            strProgress = "Setup autopolling parameters"
            blnAllowHFAutoConnect = AllowHFAutoConnect()
            ' The saved integer is used directly as the HFAutoPolling mode.
            If blnAllowHFAutoConnect Then enmEnablePolling = objINIFile.GetInteger(CallsignAndQualifier, "EnableHFPolling", HFAutoPolling.Disabled) Else enmEnablePolling = HFAutoPolling.Disabled
            strProgress = "Setup autopolling menu items"
            mnuAutoPollingSetup.Visible = blnAllowHFAutoConnect
            mnuAutoPollingSetup.Enabled = blnAllowHFAutoConnect
            mnuAutoPollingSeparator.Visible = blnAllowHFAutoConnect
            ' AndAlso binds tighter than OrElse. "Polling disabled" is shown when polling is
            ' Disabled, or when it is EnabledIfNoInternet and an Internet connection is found. The
            ' Internet check runs only in the second case.
            If enmEnablePolling = HFAutoPolling.Disabled OrElse enmEnablePolling = HFAutoPolling.EnabledIfNoInternet AndAlso objSELSALORInterop.HaveInternetConnection("Disable polling if Internet available", False) Then
                If blnAllowHFAutoConnect Then
                    lblAutoConnect.Text = "Polling disabled"
                Else
                    lblAutoConnect.Text = ""
                End If
            End If

            blnInbound = True
            ' The TNC launch, radio tuning and B2 set-up run in the startup tick rather than in
            ' Load, so Load returns first.
            tmrStartup.Enabled = True
        Catch ex As Exception
            Exceptions("Exception in Vara_Load (" & strProgress & ") -- " & Err.Description, True)
        End Try
    End Sub

    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        ' The Static flag keeps its value across ticks of this form, so the launch block runs only
        ' once. Later ticks only reload poll entries and restart the auto-poll timer.
        Static blnDoOnce As Boolean = False
        Dim strProgress As String

        ' The timer is stopped first, so a slow TNC start cannot trigger a second tick while this
        ' one is still running.
        tmrStartup.Enabled = False

        strProgress = "Starting"
        Try
            If Not blnDoOnce Then
                blnDoOnce = True

                strProgress = "Best channels"
                LoadBestChannelParameters()

                blnIsOpen = False
                VaraLog(strTNCname, "Launching " & strTNCname & " TNC", True)
                lblStatus.Text = "Initializing the " & strTNCname & " TNC..."

                strProgress = "Menu set 1"
                ' The window title and menus are worked out again here. This check uses
                ' Contains("Post Office"), and any name that is not Tortatra, Radio-only or Post
                ' Office is treated as P2P.
                If strCurrentSession.EndsWith(" Tortatra") Then
                    Me.Text = " " & strTNCname & " HF Tortatra Session - " & strMyCallsign
                    blnPeerToPeer = False
                    mnuBestChan.Enabled = True
                    mnuAutomaticConnection.Enabled = True
                    mnuForecast.Enabled = True
                    mnuMap.Enabled = True
                    mnuChannelSelection.Enabled = True
                ElseIf strCurrentSession.EndsWith(" Radio-only") Then
                    Me.Text = " " & strTNCname & " Radio-only Session - " & strMyCallsign
                    blnPeerToPeer = False
                    mnuBestChan.Enabled = True
                    mnuAutomaticConnection.Enabled = True
                    mnuForecast.Enabled = True
                    mnuMap.Enabled = True
                    mnuChannelSelection.Enabled = True
                ElseIf strCurrentSession.Contains("Post Office") Then
                    Me.Text = " " & strTNCname & " HF Post Office - " & strMyCallsign
                    blnPeerToPeer = False
                    mnuBestChan.Enabled = False
                    mnuAutomaticConnection.Enabled = False
                    mnuForecast.Enabled = True
                    mnuMap.Enabled = True
                    mnuChannelSelection.Enabled = True
                Else
                    Me.Text = " " & strTNCname & " HF Peer-to-Peer Session - " & strMyCallsign
                    blnPeerToPeer = True
                    mnuBestChan.Enabled = False
                    mnuAutomaticConnection.Enabled = False
                    mnuForecast.Enabled = False
                    mnuMap.Enabled = False
                    mnuChannelSelection.Enabled = False

                End If
                If strTNCname = "Vara FM" Then Me.Text = Me.Text.Replace(" HF", "")

                strProgress = "Create Radio"
                ' The radio object is created before the TNC starts, so the frequency step below
                ' always has one.
                objRadio = New Radio("", intDialOffset)
                ' Create the new B2 protocol object
                If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
                ' P2P wins over the radio-only and post-office flags; anything else gets a CMS
                ' session. The peer-to-peer flag is also copied onto the protocol object.
                If blnPeerToPeer = True Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                ElseIf blnRadioOnlySession Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
                ElseIf blnPostOfficeSession Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.PostOffice, True)
                Else
                    ' Assume all other Vara sessions are Tortatra sessions 
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
                End If
                objB2Protocol.B2PeerToPeer = blnPeerToPeer

                ' Mercury and Ultra use InitializeTNC; only Vara goes through InitializeVara
                ' below.
                If strTNCname = "Mercury" Or strTNCname = "Ultra" Then
                    blnIsOpen = InitializeTNC()
                Else
                    blnIsOpen = InitializeVara()
                End If

                ' Set the frequency on the radio
                strProgress = "Center Freq"

                lblStatus.Text = "Setting the radio..."
                Try
                    Dim strFrequency As String = txtCenterFrequency.Text
                    ' A missing frequency, or one below 1800000 Hz, clears the dial box but is
                    ' still passed to the radio. Values of 450000000 Hz or more match neither
                    ' branch, so nothing is set.
                    If strFrequency Is Nothing OrElse KHzToHz(strFrequency) < 1800000 Then
                        txtDialFrequency.Clear()
                        If objRadio IsNot Nothing Then
                            objRadio.SetFrequency(KHzToHz(strFrequency), "", True, 0) ' Frequency out of band
                            objRadio.USBMod = True
                        End If
                    ElseIf KHzToHz(strFrequency) >= 1800000 And KHzToHz(strFrequency) < 450000000 Then
                        ' The dial is shown 1.5 kHz below the center. For example, 7103500 Hz
                        ' gives 7103.5 - 1.5 = 7102.000.
                        txtDialFrequency.Text = Format(KHzToHz(strFrequency) / 1000 - intDialOffset / 1000, "0.000")
                        ' Only in-band frequencies are passed to the B2 protocol; the raw text
                        ' from the box is passed.
                        If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                        If objRadio IsNot Nothing Then
                            Cursor = Cursors.WaitCursor
                            objRadio.SetFrequency(KHzToHz(strFrequency), "", True, 0)
                            objRadio.USBMod = True
                            Cursor = Cursors.Default
                        End If
                    End If
                Catch ex As Exception
                    Cursor = Cursors.Default
                    Log("*** Unable to set the radio frequency: " & ex.Message & vbCr)
                    Exceptions("Exception in tmrStartup_Tick (" & strProgress & ") -- " & ex.Message, True)
                End Try

                strProgress = "Menu set 2"
                mnuVara.Enabled = True

                Cursor = Cursors.Default

                ' The rest is done by the class events above.
                If blnIsOpen Then
                    strProgress = "Set lblStatus"
                    Try
                        If blnPeerToPeer = False Then
                            lblStatus.Text = "Disconnected"
                        Else
                            lblStatus.Text = "Disconnected/Listening"
                        End If
                    Catch
                    End Try
                    blnInbound = True
                    strProgress = "Enable start"
                    EnableStart(True)

                    strProgress = "Get radio description"
                    Dim strRadio As String

                    strRadio = GetRadioDescription()
                    If strRadio IsNot Nothing AndAlso strRadio <> "" Then
                        Log("*** Using " & strRadio & vbCr)
                    Else
                        Log("*** No radio has been selected." & vbCr)
                    End If
                    Log("*** Ready" & vbCr)
                    If blnRadioOnlySession Then
                        Log("*** Radio-only session.  Only radio-only messages will be sent." & vbCr)
                    ElseIf blnPostOfficeSession Then
                        Log("*** Post Office session.  Only post office messages will be sent." & vbCr)
                    End If
                    strProgress = "Send Listen On"
                    TNCCommandToSend("LISTEN ON")
                Else
                    lblStatus.ForeColor = Color.DarkRed
                    lblStatus.Text = strTNCname & " TNC initialization failed"
                    mnuStart.Enabled = False
                End If

                Me.BringToFront()
            End If

            ' Poll entries are reloaded on every tick, including ticks after the first, and the
            ' auto-poll timer is then started.
            If blnAllowHFAutoConnect Then
                aryPolling = LoadPactorPollEntries(strTNCname)
            End If

            If blnAllowHFAutoConnect Then tmrAutoPoll.Start()
        Catch ex As Exception
            Exceptions("Exception in Vara_Activated (" & strProgress & ") " & Err.Description, True)
            MsgBox("Exception: " & Err.Description)
        End Try
    End Sub

    Private Function InitializeVara() As Boolean
        ' A PID left in the settings means an earlier run ended without clearing it. That process
        ' is killed if it still runs the TNC program, and after a 500 ms pause the stored PID is reset to -1 and flushed, so it is
        ' not killed again next time.
        intTNCProcessId = objINIFile.GetInteger("Vara TNC", "Process Id", -1)
        If intTNCProcessId <> -1 Then ' Kill the previous process if Express crashed
            Try
                Dim objProcess As Process = Process.GetProcessById(intTNCProcessId)
                If objProcess.ProcessName = IO.Path.GetFileNameWithoutExtension(strVaraProgramFile) Then
                    objProcess.Kill()
                    ' allow time for the TNC to release the serial port
                    System.Threading.Thread.Sleep(500)
                End If
            Catch
                ' Do nothing if PID not found
            End Try
            intTNCProcessId = -1
            objINIFile.WriteInteger("Vara TNC", "Process Id", intTNCProcessId)
            objINIFile.Flush()
        End If

        ' The PID is reset again here, because an earlier value may have been read without a kill
        ' being attempted.
        intTNCProcessId = -1

        ' Without auto-launch, the TNC is assumed to be running already, and only the ports are
        ' opened.
        If blnAutoLaunchVara Then
            ' FindVara looks for the Vara HF program; Vara FM keeps the program its setup names.
            If strTNCname = "Vara" Then strVaraProgramFile = FindVara()
            ' FindVara's result replaces the configured path. An empty or missing file stops
            ' start-up, and the menus are re-enabled so the user can fix the setup.
            If strVaraProgramFile = "" OrElse File.Exists(strVaraProgramFile) = False Then
                Cursor = Cursors.Default
                MsgBox("Cannot find the " & strTNCname & " TNC program  " & strVaraProgramFile)
                mnuVara.Enabled = True : mnuTNCSetup.Enabled = True
                Return False
            End If

            Log("*** Launching " & strTNCname & " TNC: " & strVaraProgramFile & vbCr)
            Try
                If blnLaunchVaraShowTNC Then
                    ' Launch the TNC showing the TNC window
                    intTNCProcessId = Shell("""" & strVaraProgramFile & """ TCPIP " & strVaraTNCAddress & " " & intVaraCommandPort.ToString, AppWinStyle.NormalNoFocus)
                Else
                    ' Launch the TNC with window minimized
                    intTNCProcessId = Shell("""" & strVaraProgramFile & """ TCPIP " & strVaraTNCAddress & " " & intVaraCommandPort.ToString, AppWinStyle.MinimizedNoFocus)
                End If
            Catch ex As Exception
                Log("Unable to launch " & strVaraProgramFile & "  " & Err.Description)
                Exceptions("Unable to launch " & strVaraProgramFile & "  " & Err.Description, True)
                Return False
            End Try
            ' Shell returns the new process ID, and a value of zero or less counts as failure. On
            ' success the PID is saved and flushed so a later run can clean it up.
            If intTNCProcessId <= 0 Then
                Log("*** Failure to start " & strTNCname & " TNC." & vbCr)
                MsgBox("Failure to start " & strTNCname & " TNC.", vbCritical, "Virtual TNC Failure")
                Return False
            Else
                blnLaunchedVaraTNC = True
                objINIFile.WriteInteger("Vara TNC", "Process Id", intTNCProcessId)
                objINIFile.Flush()
                ' Give Vara a little time to open
                System.Threading.Thread.Sleep(1000)
            End If
        End If

        ' Open the command port (defaults to 8300)
        If OpenCommandPort() = False Then
            blnIsOpen = False
            Log("*** Failure to open Command Port " & intVaraCommandPort.ToString & " to " & strTNCname & " TNC at " & strVaraTNCAddress & vbCr & "Check and make sure " & strTNCname & " TNC is running." & vbCr)
            Return False
        End If

        ' Open the data port (defaults to command port +1)
        If OpenDataPort() = False Then
            blnIsOpen = False
            Log("*** Failure to open Data Port " & intVaraDataPort.ToString & " to " & strTNCname & " TNC. Check and make sure TNC is running." & vbCr)
            Return False
        Else
            Log("*** Successfully connected to " & strTNCname & " TNC at " & strVaraTNCAddress & " port " & intVaraCommandPort.ToString & vbCr)
        End If

        ' The pause lets the TNC settle after both connections are made, before any set-up
        ' commands are sent.
        System.Threading.Thread.Sleep(1000)

        ' The return values of these set-up commands are not checked. Only the MYCALL command
        ' below can fail start-up.
        TNCCommandToSend("PUBLIC ON")
        ' CW ID is turned on if any one of these holds: the saved Morse ID setting, a ham user, or
        ' a US ham callsign.
        If blnVaraMorseIdEnabled Or blnHamUser Or IsUSham(strMyCallsign) Then
            TNCCommandToSend("CWID ON")
        Else
            TNCCommandToSend("CWID OFF")
        End If

        If blnVaraCompression Then
            TNCCommandToSend("COMPRESSION ON")
        Else
            TNCCommandToSend("COMPRESSION OFF")
        End If

        If blnPeerToPeer = False Then Log("*** Maximum signal bandwidth is set to " & intVaraBandwidth.ToString & " Hz." & vbCr)
        ' A non-zero saved channel bandwidth is sent as stored, not the capped value shown in the
        ' bandwidth box; otherwise the maximum is sent.
        If intVaraChannelBandwidth <> 0 Then
            SetBandwidth(intVaraChannelBandwidth, True)
        Else
            SetBandwidth(intVaraBandwidth, True)
        End If

        ' Send over the address
        Dim intLen As Integer = GetBaseCallsign(strMyCallsign).Length
        ' Only the base callsign is limited to 7 characters. A longer one aborts start-up before
        ' MYCALL is sent.
        If intLen > 7 Then
            MessageBox.Show("Your base callsign, " & GetBaseCallsign(strMyCallsign) & ", is " & intLen.ToString & " characters long which exceeds the Vara limit of 7 characters.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        ElseIf blnRadioOnlySession And blnPeerToPeer = False Then
            If TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-T") = False Then Return False
        ElseIf blnPostOfficeSession And blnPeerToPeer = False Then
            If TNCCommandToSend("MYCALL " & GetBaseCallsign(strMyCallsign) & "-L") = False Then Return False
        Else
            If TNCCommandToSend("MYCALL " & strMyCallsign) = False Then Return False
        End If

        ' True is returned only when the ports are open and MYCALL was accepted.
        Return True

    End Function
End Class

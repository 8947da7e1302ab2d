' Drives a Vara HF session window. On load it picks gateway or peer-to-peer mode from the session
' name, restores the saved frequency, bandwidth, bearing and range from the INI file, and reads
' the TNC address and ports. A one-shot startup timer then kills any TNC process recorded by an
' earlier run, launches the Vara TNC, opens its command and data ports, sends setup commands and
' tunes the radio. Every command goes through TNCCommandToSend, which sends it and then polls
' blnCmd until another handler sets it or the wait times out. Text compare mode makes every string
' equality test here case-insensitive, including the session names and command names.
Option Compare Text

Imports System.IO
Imports System.Threading

Partial Public Class VaraSession : Inherits Form
    Implements Session

    ''' <summary>
    ''' Runs before the TNC exists, so Start stays disabled until the startup timer finishes.
    ''' strWork holds the current step so the exception message names where loading failed.
    ''' </summary>
    Private Sub Vara_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strWork As String = "Starting"

        Try
            Me.Cursor = Cursors.WaitCursor
            blnActive = True
            blnFormClosing = False
            mnuVara.Enabled = False
            mnuChannelSelection.Enabled = False                     ' Disable menus
            mnuStop.Enabled = False
            strWork = "Disable Start"
            EnableStart(False)

            strWork = "Enable/disable menu items"

            ' The Tortatra and Radio-only sessions share gateway mode. Any other name except P2P
            ' closes the form at once, so no settings are read and the startup timer is never
            ' enabled.
            If strCurrentSession = "Vara HF Tortatra" Or strCurrentSession = "Vara HF Radio-only" Then

                blnPeerToPeer = False
                mnuAutomaticConnection.Enabled = True
                mnuBestChan.Enabled = True
                mnuForecast.Enabled = True
                mnuChannelSelection.Enabled = True
                mnuMap.Enabled = True
                txtBandwidth.DropDownStyle = ComboBoxStyle.Simple
            ElseIf strCurrentSession = "Vara HF P2P" Then
                blnPeerToPeer = True
                mnuAutomaticConnection.Enabled = False
                mnuBestChan.Enabled = False
                mnuForecast.Enabled = False
                mnuChannelSelection.Enabled = False
                mnuMap.Enabled = False

                ' Peer-to-peer hides bearing and quality, but the P2P bearing and range keys are
                ' still read into these fields below.
                lblBearing.Visible = False
                txtBearing.Visible = False
                lblQuality.Visible = False
                txtQuality.Visible = False
            Else
                Close()
                Exit Sub
            End If

            ' Only the label changes with blnDistanceMiles; the range text comes from the INI file
            ' or a channel lookup as it is.
            If blnDistanceMiles Then lblDistance.Text = "Range (mi)" Else lblDistance.Text = "Range (km)"
            ShowDistanceField()

            VaraLog("", True)
            VaraLog("---  Starting Vara Session  ---", True)
            lblStatus.Text = "Initializing the Vara Session..."
            strWork = "Set session window and colors"

            SetSessionWindow(Me, "Vara HF", 775, 400)               ' Set up window and colors
            SetTextFontAndColors(txtVaraSession, True)

            strWork = "Setup favorite channels"
            SetupFavoriteChannelList()
            strWork = "Set up best channels"
            LoadBestChannels()

            strWork = "Set text field values"
            If blnPeerToPeer = False Then
                ' The maximum signal bandwidth is read in gateway mode even when the saved
                ' frequency is not restored, and defaults to 2300 Hz.
                intVaraBandwidth = objINIFile.GetInteger(CallsignAndQualifier(), "Vara SELSALOR Bandwidth", 2300)
                ' When blnRememberFrequency is False, none of these fields is filled here,
                ' txtBandwidth included.
                If blnRememberFrequency = True Then                         ' Populate saved frequency
                    txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara SELSALOR Remote Callsign", "")
                    txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara SELSALOR Center Frequency", "0.000")
                    intVaraChannelBandwidth = objINIFile.GetInteger(CallsignAndQualifier(), "Vara SELSALOR Channel Bandwidth", 0)
                    ' A saved channel bandwidth is shown clamped to the maximum. For example,
                    ' channel 2750 with maximum 2300 shows 2300, and channel 500 shows 500. Zero
                    ' means none was saved, so the maximum is shown.
                    If intVaraChannelBandwidth > 0 Then
                        Dim intBandwidth As Integer = intVaraChannelBandwidth
                        If intBandwidth > intVaraBandwidth Then intBandwidth = intVaraBandwidth
                        txtBandwidth.Text = intBandwidth.ToString
                    Else
                        txtBandwidth.Text = intVaraBandwidth.ToString
                    End If
                    txtBearing.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara SELSALOR Bearing", "")
                    ' An empty saved bearing falls back to the bearing looked up for the remote
                    ' callsign.
                    If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                    txtDistance.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara SELSALOR Range", "")
                    If txtDistance.Text = "" Then txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
                End If
                mnuAutomaticConnection.Enabled = True
                mnuBestChan.Enabled = True
                txtBandwidth.Width = 40
            Else
                ' Peer-to-peer values use their own P2P keys and are restored regardless of
                ' blnRememberFrequency.
                txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara P2P Remote Callsign", "")
                txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara P2P Center Frequency", "0.000")
                txtBearing.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara P2P Bearing", "")
                txtDistance.Text = objINIFile.GetString(CallsignAndQualifier(), "Vara P2P Range", "")

                intVaraBandwidth = objINIFile.GetInteger(CallsignAndQualifier(), "Vara P2P Bandwidth", 2300)
                ' The channel bandwidth defaults to the maximum bandwidth just read, so a first
                ' run shows 2300.
                intVaraChannelBandwidth = objINIFile.GetInteger(CallsignAndQualifier(), "Vara P2P Channel Bandwidth", intVaraBandwidth)
                txtBandwidth.Text = intVaraChannelBandwidth.ToString
                mnuAutomaticConnection.Enabled = False
                mnuBestChan.Enabled = False
            End If

            strWork = "Check bandwidth parameters"
            ' Replaces a zero or negative INI value with 2300 before the startup timer passes it
            ' to SetBandwidth.
            If intVaraBandwidth <= 0 Then intVaraBandwidth = 2300
            strWork = "Set bearing and path quality"
            ' An empty bearing triggers a lookup that overwrites the distance too, even if a
            ' distance was restored.
            If txtBearing.Text = "" Then
                txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
            End If
            ' Path quality is looked up from both the remote callsign and the center frequency.
            SetPathQuality(LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))

            strWork = "Get Vara IP address and port"
            ' The data port is always the command port plus one: default 8300 gives data port
            ' 8301.
            intVaraCommandPort = objINIFile.GetInteger("Vara TNC", "TCP Port", 8300)
            intVaraDataPort = intVaraCommandPort + 1
            strVaraTNCAddress = objINIFile.GetString("Vara TNC", "TNC Address", "127.0.0.1")
            blnAutoLaunchVara = objINIFile.GetBoolean("Vara TNC", "Auto Launch Vara", True)
            blnLaunchVaraShowTNC = objINIFile.GetBoolean("Vara TNC", "Launch Vara Show TNC", False)
            blnVaraLog = objINIFile.GetBoolean("Vara TNC", "Log Vara commands", False)
            blnVaraCompression = objINIFile.GetBoolean("Vara TNC", "Enable Compression", True)

            intAutoConnectInterval = objINIFile.GetInteger(CallsignAndQualifier(), "Vara Auto-connect Interval", 0)
            ' Nothing is the default when no auto-connect time has been stored yet.
            dttLastAutoConnect = objINIFile.GetDateTime(CallsignAndQualifier(), "Vara Last Auto-connect", Nothing)
            blnVaraMorseIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier, "Morse ID", True)      ' Enable/disable Morse ID
            ' Ham users get Morse ID whatever the INI value says.
            If blnHamUser Then blnVaraMorseIdEnabled = True


            strWork = "Setup autopolling parameters"
            ' Polling can come from the INI only when HF auto-connect is allowed; otherwise it is
            ' forced to Disabled.
            blnAllowHFAutoConnect = AllowHFAutoConnect()
            If blnAllowHFAutoConnect Then
                ' The stored integer is taken as the polling mode, and 0 counts as off in the test
                ' below.
                enmEnablePolling = objINIFile.GetInteger(CallsignAndQualifier(), "EnableHFPolling", 0)
            Else
                enmEnablePolling = HFAutoPolling.Disabled
            End If

            strWork = "Setup autopolling menu items"
            mnuAutoPollingSetup.Visible = blnAllowHFAutoConnect
            mnuAutoPollingSetup.Enabled = blnAllowHFAutoConnect
            mnuAutoPollingSeparator.Visible = blnAllowHFAutoConnect
            ' The label reads "Polling disabled" when polling is off, or when it runs only without
            ' Internet and a connection is found. It is left blank when auto-connect is not
            ' allowed at all.
            If enmEnablePolling = 0 OrElse (enmEnablePolling = HFAutoPolling.EnabledIfNoInternet AndAlso objSELSALORInterop.HaveInternetConnection("Disable polling if Internet available", False)) Then
                If blnAllowHFAutoConnect Then lblAutoConnect.Text = "Polling disabled" Else lblAutoConnect.Text = ""
            End If

            blnInbound = True

            ' Launching the TNC and opening the ports happen in tmrStartup_Tick, after Load has
            ' returned.
            tmrStartup.Enabled = True                                                  ' Enable delay for process restart

        Catch ex As Exception
            ' Err.Description holds the exception text, and strWork names the last step reached.
            Call Exceptions("Exception in Vara_Load (" + strWork + ") -- " + Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' The timer is disabled and the static blnStarted is checked, so the startup block runs once
    ''' per form. Any later tick only reloads the poll entries and restarts the autopoll timer.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        tmrStartup.Enabled = False                              ' Only start once
        Static blnStarted As Boolean = False

        Dim strWork As String = "Starting"
        Try

            If blnStarted = False Then
                blnStarted = True

                strWork = "Best channels"
                LoadBestChannelParameters()
                ' blnIsOpen becomes True only after MYCALL succeeds. Every failure jumps to
                ' SetRadio with it still False, which selects the failure display below.
                blnIsOpen = False                                                       ' Assume command port is not open

                VaraLog("Launching Vara TNC", True)
                lblStatus.Text = "Initializing the Vara TNC..."

                ' Start Vara Interface 
                strWork = "Menu set 1"

                ' Enable/disable menus
                If strCurrentSession = "Vara HF Tortatra" Then
                    ' Here, unlike Vara_Load, any name other than the two gateway names is treated
                    ' as peer-to-peer, and the window title names the mode and callsign.
                    Me.Text = " Vara HF Tortatra Session - " + strMyCallsign
                    blnPeerToPeer = False
                    mnuBestChan.Enabled = True
                    mnuAutomaticConnection.Enabled = True
                    mnuForecast.Enabled = True
                    mnuMap.Enabled = True
                    mnuChannelSelection.Enabled = True
                ElseIf strCurrentSession = "Vara HF Radio-only" Then
                    Me.Text = " Vara HF Radio-only Session - " + strMyCallsign
                    blnPeerToPeer = False
                    mnuBestChan.Enabled = True
                    mnuAutomaticConnection.Enabled = True
                    mnuForecast.Enabled = True
                    mnuMap.Enabled = True
                    mnuChannelSelection.Enabled = True
                Else
                    Me.Text = " Vara HF Peer-to-Peer Session - " + strMyCallsign
                    blnPeerToPeer = True
                    mnuBestChan.Enabled = False
                    mnuAutomaticConnection.Enabled = False
                    mnuForecast.Enabled = False
                    mnuMap.Enabled = False
                    mnuChannelSelection.Enabled = False
                End If

                strWork = "Create Radio"
                ' The radio is created before any failure jump, so SetRadio can still tune it when
                ' the TNC cannot be reached.
                objRadio = New Radio("", 1500)                                   ' Create new radio

                ' Start new B2F Protocol handler
                If blnPeerToPeer Then
                    ' Peer-to-peer takes precedence over blnRadioOnlySession when choosing the B2
                    ' session type; anything else is a CMS session.
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                ElseIf blnRadioOnlySession Then
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.RadioOnly, True)
                Else
                    objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.CMS, True)
                End If
                objB2Protocol.B2PeerToPeer = blnPeerToPeer

                ' Does VARA.exe already exist?
                intTNCProcessId = objINIFile.GetInteger("Vara TNC", "Process Id", -1)
                ' A stored process id marks a TNC launched earlier. It is killed, with errors
                ' ignored if the process is gone, followed by a half-second pause. Then -1 is
                ' written and flushed so the same id is not killed again.
                If intTNCProcessId <> -1 Then
                    Try
                        Process.GetProcessById(intTNCProcessId).Kill()
                        Thread.Sleep(500)
                    Catch
                    End Try
                    intTNCProcessId = -1
                    objINIFile.WriteInteger("Vara TNC", "Process Id", intTNCProcessId)
                    objINIFile.Flush()
                End If

                ' Stays -1 when auto-launch is off; the TNC is then expected to be running at the
                ' configured address.
                intTNCProcessId = -1
                ' Find VARA.exe
                If blnAutoLaunchVara Then
                    strVaraProgramFile = FindVara()
                    ' If the program is missing, the user is told and the Vara and TNC setup menus
                    ' are re-enabled so the path can be changed. The sub exits before tuning the
                    ' radio, enabling Start or starting autopoll.
                    If strVaraProgramFile = "" OrElse Not File.Exists(strVaraProgramFile) Then
                        Me.Cursor = Cursors.Default
                        MsgBox("Cannot find the Vara TNC program: " + strVaraProgramFile)
                        mnuVara.Enabled = True
                        mnuTNCSetup.Enabled = True
                        Exit Sub
                    End If
                    Log("*** Launching VARA TNC" + vbCr)
                    strWork = "Shell"
                    Try
                        If blnLaunchVaraShowTNC Then
                            intTNCProcessId = Shell(Chr(34) + strVaraProgramFile + Chr(34) + " TCPIP " + strVaraTNCAddress + " " + intVaraCommandPort.ToString, vbNormalNoFocus)
                        Else
                            intTNCProcessId = Shell(Chr(34) + strVaraProgramFile + Chr(34) + " TCPIP " + strVaraTNCAddress + " " + intVaraCommandPort.ToString, vbMinimizedFocus)
                        End If
                    Catch ex As Exception
                        Call Log("Unable to launch " + strVaraProgramFile + "  " + Err.Description)
                        Call Exceptions("Unable to launch " + strVaraProgramFile + "  " + Err.Description, True)
                        GoTo SetRadio
                    End Try
                    ' Shell returns the new process id, so a value of 0 or less is treated as a
                    ' failed launch.
                    If intTNCProcessId <= 0 Then
                        Call Log("*** Failure to start VARA.exe virtual TNC." + vbCr)
                        MsgBox("Failure to start VARA.exe virtual TNC.", MsgBoxStyle.Critical, "Virtual TNC Failure")
                        GoTo SetRadio
                    End If

                    blnLaunchedVaraTNC = True
                    ' The id is saved so the next session's startup can kill this TNC before
                    ' launching another.
                    objINIFile.WriteInteger("Vara TNC", "Process Id", intTNCProcessId)
                    objINIFile.Flush()
                    ' Wait for Vara.exe to open the command port
                    Thread.Sleep(1000)
                End If

                ' The command port is opened before the data port, and either failure leaves
                ' blnIsOpen False.
                If OpenCommandPort() = False Then
                    blnIsOpen = False
                    Log("*** Failure to open Command Port " + intVaraCommandPort.ToString + " to Vara TNC at " + strVaraTNCAddress + vbCr & "Check and make sure Vara TNC is running." + vbCr)
                    GoTo SetRadio
                End If

                strWork = "Open Data"
                If OpenDataPort() = False Then
                    blnIsOpen = False
                    Log("*** Failure to open Data Port " + intVaraDataPort.ToString + " to Vara TNC. Check and make sure Vara TNC is running." + vbCr)
                    GoTo SetRadio
                End If

                Log("*** Successfully connected to VARA TNC at " + strVaraTNCAddress + " port " + intVaraCommandPort.ToString + vbCr)

                ' Initialize command port
                Thread.Sleep(1000)
                TNCCommandToSend("PUBLIC ON")                           ' Set station to public (counts against daily station usage limit)
                ' Morse ID is turned on if the INI enables it, the user is a ham, or the callsign
                ' passes IsUSham; otherwise it is sent OFF.
                If blnVaraMorseIdEnabled = True Or blnHamUser = True Or IsUSham(strMyCallsign) Then TNCCommandToSend("CWID ON") Else TNCCommandToSend("CWID OFF")        ' Enable/disable Morse ID

                If blnVaraCompression Then TNCCommandToSend("COMPRESSION ON") Else TNCCommandToSend("COMPRESSION OFF")
                If blnPeerToPeer = False Then Log("*** Maximum signal bandwidth is set to " + intVaraBandwidth.ToString + " Hz." + vbCr)

                ' Any nonzero channel bandwidth is used; zero falls back to the maximum bandwidth.
                If intVaraChannelBandwidth Then
                    SetBandwidth(intVaraChannelBandwidth, True)
                Else
                    SetBandwidth(intVaraBandwidth, True)
                End If

                ' A base callsign over 7 characters stops setup before MYCALL, e.g. 8 characters.
                ' The session then shows as failed.
                Dim intLength As Integer = GetBaseCallsign(strMyCallsign).Length
                If intLength > 7 Then
                    MessageBox.Show("Your base callsign, " + GetBaseCallsign(strMyCallsign) + ", is " + intLength.ToString + " characters long which exceeds the Vara limit of 7 characters.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    GoTo SetRadio
                ElseIf blnRadioOnlySession And Not blnPeerToPeer Then
                    ' Radio-only gateway sessions register the base callsign with "-T" appended; a
                    ' failed reply skips marking the port open.
                    If TNCCommandToSend("MYCALL " + GetBaseCallsign(strMyCallsign) + "-T") = False Then GoTo SetRadio ' Follow with -T qualifier
                Else
                    ' Peer-to-peer and CMS sessions send the full callsign as stored.
                    If TNCCommandToSend("MYCALL " + strMyCallsign) = False Then GoTo SetRadio ' Set my callsign and wait for reply
                End If

                blnIsOpen = True                                            ' Command port is open
                ' Set the radio based on the last gateway selected
SetRadio:
                ' Reached on both success and failure, so the radio is tuned even when the TNC
                ' could not be set up.
                strWork = "Center Freq"
                lblStatus.Text = "Setting the radio..."
                Try
                    Dim strFrequency As String = txtCenterFrequency.Text
                    ' KHzToHz turns the kHz text into Hz, e.g. "14105.000" gives 14105000. Below
                    ' 1800000 Hz, the dial box is cleared but the radio is still set to that
                    ' value.
                    If strFrequency Is Nothing OrElse KHzToHz(strFrequency) < 1800000 Then
                        txtDialFrequency.Clear()
                        If objRadio IsNot Nothing Then
                            objRadio.SetFrequency((KHzToHz(strFrequency)), "", True)
                            objRadio.USBMod = True
                        End If
                    ElseIf KHzToHz(strFrequency) >= 1800000 And KHzToHz(strFrequency) < 450000000 Then
                        ' The dial frequency is the center minus 1.5 kHz, e.g. 14105.000 gives
                        ' 14103.500. Frequencies at or above 450000000 Hz get neither a dial value
                        ' nor a radio setting.
                        txtDialFrequency.Text = Format((KHzToHz(strFrequency) / 1000.0) - 1.5, "0.000")
                        If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                        If objRadio IsNot Nothing Then
                            Cursor = Cursors.WaitCursor
                            objRadio.SetFrequency((KHzToHz(strFrequency)), "", True)           ' Set the radio frequency and dial frequency line text box
                            objRadio.USBMod = True
                            Cursor = Cursors.Default
                        End If
                    End If
                Catch
                End Try

                strWork = "Menu set 2"
                mnuVara.Enabled = True
                Cursor = Cursors.Default

                ' The success path enables Start, logs the radio in use and puts the TNC into
                ' listen mode.
                If blnIsOpen Then
                    strWork = "Set lblStatus"
                    Try
                        If blnPeerToPeer = False Then
                            lblStatus.Text = "Disconnected"
                        Else
                            lblStatus.Text = "Disconnected/Listening"
                        End If
                    Catch
                    End Try

                    blnInbound = True
                    strWork = "Enable start"
                    EnableStart(True)

                    strWork = "Get radio description"
                    Dim strRadioDescr As String = GetRadioDescription()
                    If strRadioDescr IsNot Nothing AndAlso strRadioDescr <> "" Then
                        Call Log("*** Using " + strRadioDescr + vbCr)
                    Else
                        Call Log("*** No radio has been selected." + vbCr)
                    End If
                    Call Log("*** Ready" + vbCr)
                    If blnRadioOnlySession Then Call Log("*** Radio-only session" + vbCr)

                    strWork = "Send Listen On"
                    TNCCommandToSend("LISTEN ON")                               ' Listen to the channel
                Else
                    ' On failure, the status is shown in red and Start stays disabled, so no
                    ' connection can be tried.
                    lblStatus.ForeColor = Color.DarkRed
                    lblStatus.Text = "VARA TNC initialization failed"
                    mnuStart.Enabled = False
                End If

                Me.BringToFront()
            End If

            ' This runs on every tick, outside the blnStarted guard, so poll entries are reloaded
            ' each time the timer fires.
            If blnAllowHFAutoConnect = True Then
                aryPolling = LoadPactorPollEntries("Vara")
            End If

            If blnAllowHFAutoConnect = True Then
                tmrAutoPoll.Start()                             ' Restart autopoll timer
            End If

            Exit Sub

        Catch ex As Exception                                                              ' Exception
            Call Exceptions("Exception in Vara_Activated (" + strWork + ") " + Err.Description, True)                      ' Test for event overriding current message (retain existing caller info)
            MsgBox("Exception: " + Err.Description)
        End Try
    End Sub

    ' Returns if autopolling should be started
    Private Function DoAutoPolling() As Boolean
        ' Disabled gives False and EnabledAlways gives True. Any other mode gives True only when
        ' no Internet connection is found.
        If enmEnablePolling = HFAutoPolling.Disabled Then Return False Else If enmEnablePolling = HFAutoPolling.EnabledAlways Then Return True Else Return objSELSALORInterop.HaveInternetConnection("Vara autopolling", False) = False
    End Function

    Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    ' Close the session
    Sub CloseSession() Implements Session.CloseSession
        VaraLog("--- Closing Session ---", True)
        Close()
    End Sub

    ''' <summary>
    ''' EnableStart keeps Stop enabled exactly while Start is disabled, so an enabled Stop marks a
    ''' connection in progress.
    ''' </summary>
    Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress                      ' If a connection is in progress
        Return mnuStop.Enabled
    End Function

    Function Radio() As Radio Implements Session.Radio
        Return objRadio
    End Function

    ''' <summary>
    ''' Bearing and distance come from the channel lookup for the new callsign. Path quality is set
    ''' to -1 rather than looked up.
    ''' </summary>
    Sub RemoteCallsign(ByVal strRemoteCallsign As String) Implements Session.RemoteCallsign
        txtRemoteCallsign.Text = strRemoteCallsign             ' Set the callsign
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        txtDistance.Text = LookupChannelDistance(txtRemoteCallsign.Text)
        SetPathQuality(-1)
    End Sub

    ' Show a packet session
    Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

    ' Enable or disable the Start and and Begin outbound forwarding buttons
    ' A comparison to Nothing is necessary to test for the start button not being created yet.
    Private Sub EnableStart(blnEnable As Boolean)
        ' blnFormClosing stops controls from being touched once closing has begun.
        If Me IsNot Nothing AndAlso mnuStart IsNot Nothing AndAlso blnFormClosing = False Then
            Try
                ' Enabling resets dttDisconnect to Date.MaxValue.
                If blnEnable = True Then dttDisconnect = Date.MaxValue
                If blnPeerToPeer = True Then
                    mnuChannelSelection.Enabled = False                         ' Disable the channel history in peer-to-peer mode
                    mnuMap.Enabled = False
                Else
                    mnuChannelSelection.Enabled = blnEnable
                    mnuMap.Enabled = blnEnable
                End If
                pbTransfer.Value = 0                ' Reset progress bar
                ' The button and menu group changes only when the state actually flips. Repeated
                ' calls with the same value only reset the progress bar and the channel and map
                ' menus.
                If mnuStart.Enabled <> blnEnable Then
                    mnuStart.Enabled = blnEnable
                    lblFavoriteChannels.Enabled = blnEnable
                    cmbFavoriteChannels.Enabled = blnEnable
                    btnSelectFavorite.Enabled = blnEnable
                    btnAddToFavorites.Enabled = blnEnable
                    btnRemoveFromFavorites.Enabled = blnEnable
                    ' Automatic connection is never enabled in peer-to-peer mode, even when Start
                    ' is.
                    mnuAutomaticConnection.Enabled = blnEnable And blnPeerToPeer = False          ' Don't used automatic connection in peer-to-peer mode
                    mnuBestChannelSetup.Enabled = blnEnable
                    mnuSetup.Enabled = blnEnable
                    mnuStop.Enabled = Not blnEnable
                    mnuAbort.Enabled = Not blnEnable
                    ' ALE scanning is switched with Start only while no automatic connection
                    ' object exists.
                    If objRadio IsNot Nothing And objAutoConnect Is Nothing Then objRadio.EnableALEscanning(blnEnable) ' Enable or disable ALE bg scan based on whether a message is being sent or received
                End If
            Catch
                ' Errors raised while the form is closing are dropped without a message.
                If Me Is Nothing OrElse mnuStart Is Nothing OrElse blnFormClosing = True Then Exit Sub
                Call Exceptions("VaraSession.EnableStart exception: " + Err.Description, True)
                MessageBox.Show("An error occurred enabling Start button.  Please restart the session.", "Error encountered", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Peer-to-peer clicks Start; other modes click Automatic Connection. The result tells whether
    ''' that item was enabled and so could be clicked.
    ''' </summary>
    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If blnPeerToPeer = True Then
            If mnuStart.Enabled = True Then
                mnuStart.PerformClick()                                         ' Start a peer-to-peer session
                Return True
            Else
                Return False
            End If
        Else
            If mnuAutomaticConnection.Enabled = True Then
                mnuAutomaticConnection.PerformClick()                                         ' Start an auto-connecting session
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection
    End Sub

    ' Send a command string to the TNC and wait for completion of the command
    '
    ' Parameters: strCommand - command to send
    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
        ' With no command socket, nothing is sent and success is reported.
        If objIPPortCommands Is Nothing Then Return True
        ' blnCmd is cleared before sending, so the wait loop below reacts only to a reply after
        ' this command.
        blnCmd = False

        ' A disconnected socket restarts the session instead of sending, and still reports True.
        If objIPPortCommands.Connected = False Then
            RestartSession(True)
            Return True
        End If
        strLastCommand = strCommand
        '       Send command
        Try
            ' Each command is terminated with a carriage return; a send error restarts the session
            ' and returns False.
            objIPPortCommands.Send(GetBytes(strCommand + vbCr))
        Catch
            RestartSession(True)
            Return False            ' Exit if command port error
        End Try
        Thread.Sleep(10)
        VaraLog("Out: " + strCommand, True)

        ' Check for commands that do not give a response
        If strCommand = "DISCONNECT" Or strCommand = "ABORT" Or strCommand.StartsWith("LISTEN") Or strCommand.StartsWith("PUBLIC") Then
            ' DISCONNECT, ABORT and any LISTEN or PUBLIC command get no reply from the TNC. They
            ' pause 100 ms and report success instead of waiting.
            Thread.Sleep(100)
            blnCmd = True
            Return True
        End If

        ' The deadline is 10 seconds from now, but it is checked only when blnEnableCmdTimeout is
        ' set. Otherwise the loop waits for blnCmd with no limit.
        Dim dttStart As Date = Now.AddSeconds(10)                                    ' Wait up to 10 seconds for completion
        Do
            Thread.Sleep(10)
            If blnCmd = True Then Exit Do

            If blnEnableCmdTimeout AndAlso Date.Compare(dttStart, Now) < 0 Then
                ' After a timeout, the code logs, waits 5 seconds, restarts the session and
                ' reports failure.
                Call Log("*** Timeout while waiting for reply from VARA TNC to command." + vbCr)
                Thread.Sleep(5000)
                RestartSession(True)
                Return False
            End If

        Loop
        Return True
    End Function

    ' Initialize Progress Bar as Idle
    Private Sub InitProgressBar()
        ' Zeroing both baselines and setting Idle makes the next progress update use the transmit
        ' branch.
        intMsgTransmitBytesStart = 0
        intMsgReceiveBytesStart = 0
        pbTransfer.Value = 0
        blnBinaryTransfer = False
        enmMsgTransferState = MsgTransferState.Idle
    End Sub

    ' Routine to update the progress bar
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        Dim intValue As Integer

        ' Progress is measured in bytes since the baseline saved by OnB2MsgTransfer. For example,
        ' baseline 1200 and counter 3200 give 2000, clamped to Maximum so the bar never overflows.
        If enmMsgTransferState = MsgTransferState.Receiving Then
            If intMsgReceiveBytesStart < intMsgReceiveBytes Then                  ' Update if we have something to update
                intValue = intMsgReceiveBytes - intMsgReceiveBytesStart
                If pbTransfer.Maximum >= intValue Then
                    pbTransfer.Value = intValue
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0                                                        ' Something is wrong
            End If

        Else
            ' Transmit progress uses the same sum; a counter not above its baseline shows 0.
            If intMsgTransmitBytesStart < intMsgTransmitBytes Then
                intValue = intMsgTransmitBytes - intMsgTransmitBytesStart
                If pbTransfer.Maximum >= intValue Then
                    pbTransfer.Value = intValue
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0                                                        ' Something is wrong
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starting a receive sets the bar's maximum to that message's size. Sends add up instead, e.g.
    ''' 3000 then 2000 bytes gives maximum 5000. Either way the current byte counter becomes the
    ''' baseline for OnProgressUpdate.
    ''' </summary>
    Private Sub OnB2MsgTransfer(intSize As Integer, enmXfer As MsgTransferState) Handles objB2Protocol.B2MsgTransfer
        pbTransfer.Value = 0                                                             ' Reset the progress bar
        enmMsgTransferState = enmXfer
        If enmXfer = MsgTransferState.Receiving Then
            intFullReceiveSize = intSize                                                ' Get full receive size
            pbTransfer.Maximum = intFullReceiveSize
            intFullSendSize = 0
            intMsgReceiveBytesStart = intMsgReceiveBytes
            ' Right-to-left is used for receives and normal layout for sends.
            pbTransfer.RightToLeft = RightToLeft.Yes                                    ' Display remaining bytes to transfer
            pbTransfer.RightToLeftLayout = True
        Else
            intFullReceiveSize = 0
            intFullSendSize += intSize                                                  ' Get full send size
            pbTransfer.Maximum = intFullSendSize
            intMsgTransmitBytesStart = intMsgTransmitBytes
            pbTransfer.RightToLeft = RightToLeft.Inherit                                ' Display bytes sent so far
            pbTransfer.RightToLeftLayout = False
        End If
        ' The transfer start is kept in UTC, while the activity time uses local time.
        dttTransferStart = Date.UtcNow                                                  ' Get transfer start and activity time
        dttActivity = Date.Now()
    End Sub

    Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue                                                    ' Get whether binary B2 or ARQ transfer
        ' Leaving binary transfer resets the bar and the byte baselines through InitProgressBar.
        If blnValue = False Then InitProgressBar()
    End Sub

End Class

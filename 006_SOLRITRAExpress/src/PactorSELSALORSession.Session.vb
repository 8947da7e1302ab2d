' PactorSELSALORSession members in this file: the Session interface, the form's component
' container, Load, the start-up tick and closing, the Start/Stop menu state, the log, and
' starting and stopping auto-connect.
Partial Public Class PactorSELSALORSession

    Private components As System.ComponentModel.IContainer
    Private strFavorites() As String
    Private enmLastReadyState As ReadyState
    Private clrFree As Color = Color.White
    Private clrBusy As Color = Color.White
    Private clrBackFree As Color = Color.Green
    Private clrBackBusy As Color = Color.Red
    Private dttChannelSkip As Date
    Private intBusyAutoPollRetryTime As Integer = 600
    Private intNoConnectRetryTime As Integer = 1200
    Private strBearing As String
    Private intRange As Integer
    ''' <summary>
    ''' Counts poll ticks up to the one-time propagation check; negative once it has run.
    ''' </summary>
    Private intCheckedPropagation As Integer = 0
    Private blnRestartNeeded As Boolean
    Private dttRestartTime As Date
    Private blnCloseSession As Boolean
    Private blnSelectingFavoriteChannel As Boolean
    Private blnShowChannelModes As Boolean = True

    Public Sub New()
        blnIgnoreAESchange = True       ' The designer's "AES Off" text is no operator's choice
        InitializeComponent()
        blnIgnoreAESchange = False
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Pactor settings, resolves the level and AES state and disables the session
    ''' controls; tmrStartup then creates B2Protocol, the TNC and the radio, as in the P2P form.
    ''' </summary>
    Private Sub PactorSELSALOR_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        blnActive = True
        blnFormClosing = False

        mnuAbort.Enabled = False
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        mnuChannelSelection.Enabled = False
        lblFavoriteChannels.Enabled = False
        cmbFavoriteChannels.Enabled = False
        btnSelectFavorite.Enabled = False
        btnAddToFavorites.Enabled = False
        btnRemoveFromFavorites.Enabled = False

        If blnDistanceMiles Then
            mnuRange.Text = "Range (mi)"
        Else
            mnuRange.Text = "Range (km)"
        End If

        SetSessionWindow(Me, "Pactor SELSALOR", 640, 400)
        SetTextFontAndColors(txtPactorSession, True)

        strPactorAESkey = objINIFile.GetString("Pactor", "AES Firmware Key", "")
        strPactorTNCType = objINIFile.GetString("Pactor TNC", "Type", "")
        strPactorSerialPort = objINIFile.GetString("Pactor TNC", "Port", "")
        strPactorIPaddress = objINIFile.GetString("Pactor TNC", "IP Address", "")
        strPactorIPport = objINIFile.GetString("Pactor TNC", "IP Port", "3000")
        intPactorFSKLevel = GetBoundedINIInteger("Pactor TNC", "FSKA", 150, 0, 4000)
        intPactorPSKLevel = GetBoundedINIInteger("Pactor TNC", "PSKA", 150, 0, 4000)
        intPactorTxDelay = GetBoundedINIInteger("Pactor TNC", "TX Delay", 30, 0, 80)
        intPactorCsDelay = GetBoundedINIInteger("Pactor TNC", "CS Delay", 50, 1, 155)
        intPactorSerialBaud = objINIFile.GetInteger("Pactor TNC", "Baud", 57600)
        blnPactorBusy = objINIFile.GetBoolean("Pactor TNC", "Pactory Busy Detection", False)
        blnPactorLongpath = objINIFile.GetBoolean("Pactor TNC", "Pactor Longpath", False)
        blnPactorFecIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier(), "Pactor FEC ID", False)
        blnPactorAES = objINIFile.GetBoolean(CallsignAndQualifier(), "Pactor AES", False)
        intPactorCallTries = GetBoundedINIInteger("Pactor TNC", "Pactor Call Tries", 35, 30, 255)
        intPactorRetries = objINIFile.GetInteger("Pactor TNC", "Pactor Retries", 35)

        strMaxPactorLevel = objINIFile.GetString(CallsignAndQualifier(), "Max Pactor Level", "")
        If strMaxPactorLevel = "" Then strMaxPactorLevel = objINIFile.GetString("Pactor TNC", "Max Level", "3")
        If Not P4modem(strPactorTNCType) And strMaxPactorLevel = "4" Then strMaxPactorLevel = "3"
        If Not P4modem(strPactorTNCType) Then blnPactorAES = False
        If HamUser() Then            ' No busy override, FEC ID or encryption for hams
            blnPactorBusy = False
            blnPactorFecIdEnabled = False
            blnPactorAES = False
            mnuAES.Enabled = False
        Else
            mnuAES.Enabled = True
        End If
        SetAES()
        If blnPactorAES Then strMaxPactorLevel = "4"
        If strMaxPactorLevel = "4" Then tmrPoll.Interval = 80 Else tmrPoll.Interval = 100
        UpdatePactorLevelDisplay()

        intAutoConnectInterval = objINIFile.GetInteger(CallsignAndQualifier(), "Pactor Auto-connect Interval", 0)
        blnAllowHFAutoConnect = AllowHFAutoConnect()
        If blnAllowHFAutoConnect Then enmEnablePolling = objINIFile.GetInteger(CallsignAndQualifier(), "EnableHFPolling", HFAutoPolling.Disabled) Else enmEnablePolling = HFAutoPolling.Disabled
        mnuAutoPolling.Visible = blnAllowHFAutoConnect
        mnuAutoPollingSeparator.Visible = blnAllowHFAutoConnect
        mnuAutomaticConnection.Enabled = blnAllowHFAutoConnect And Not blnPostOfficeSession
        aryPolling = LoadPactorPollEntries("Pactor")

        tmrStartup.Enabled = True
    End Sub

    ''' <summary>
    ''' One-shot start-up: checks the TNC settings (offering the setup dialog once), creates
    ''' B2Protocol through SetRadioOnly and the SCS TNC, starts the TNC and the radio, loads the
    ''' favorites and restores the last channel. strTrace names the step for the exception report.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        tmrStartup.Enabled = False
        Static blnFirstTime As Boolean
        Dim strTrace As String = "Checking the TNC settings"
        Application.DoEvents()
        Try
            If blnFirstTime Then Exit Sub
            blnFirstTime = True

            txtPactorSession.Clear()
            Dim strPortInUse As String = "Port " & strPactorSerialPort & ", " & intPactorSerialBaud.ToString & " baud"
            If strPactorSerialPort = "(TCP/IP)" Then strPortInUse = "IP address " & strPactorIPaddress & ":" & strPactorIPport
            Log("*** Initializing the " & strPactorTNCType & " TNC,  Pactor " & strMaxPactorLevel & ", " & strPortInUse & vbCr)

            If strPactorSerialPort = "" Or strPactorTNCType = "" Then
                Dim strMode As String = "Tortatra"
                If blnRadioOnlySession Then strMode = "Radio-only"
                If New PactorSetup(strMode).ShowDialog = DialogResult.OK Then
                    RestartSession(True)
                    Exit Sub
                End If
                Close()
                Exit Sub
            End If

            strTrace = "Creating B2Protocol"
            SetRadioOnly(blnRadioOnlySession)

            strTrace = "Creating the TNC"
            If strPactorTNCType.StartsWith("PTC-") Then
                objTNC = New PactorSCS(False)
                SetStart(True)
            Else
                MsgBox("Pactor TNC type not recognized.", MsgBoxStyle.Information)
                Exit Sub
            End If
            objTNC.SetCallsignHost(strMyCallsign)

            If strMyCallsign.Length > 8 Then
                MessageBox.Show("Your callsign, " & strMyCallsign & ", is " & strMyCallsign.Length.ToString & " characters long which exceeds the Pactor modem limit of 8 characters.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            ElseIf strMyCallsign.Length = 8 And blnRadioOnlySession Then
                MessageBox.Show("Your callsign, " & strMyCallsign & ", is 8 characters long which exceeds the limit of 7 characters for radio-only calls.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            strTrace = "Starting TNC"
            objTNC.NewStart()

            strTrace = "Allocating radio object"
            Dim strRadioDescriptor As String = GetRadioDescription()
            If strRadioDescriptor <> "" Then
                Log("*** Using " & strRadioDescriptor & vbCr)
            Else
                Log("*** No radio has been selected." & vbCr)
            End If
            If objRadio Is Nothing Then objRadio = New Radio(strPactorTNCType, 1500)

            strTrace = "Setting up list of favorite channels"
            SetupFavoriteChannelList()
            If blnAllowHFAutoConnect Then LoadBestChannels()

            strTrace = "Setting screen field values"
            If blnRememberFrequency Then
                txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor SELSALOR Remote Callsign", "")
                txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor SELSALOR Center Frequency", "0.000")
                If KHzToHz(txtCenterFrequency.Text) > 1800000 Then
                    txtDialFrequency.Text = Format((ConvertStringToDouble(txtCenterFrequency.Text, "PactorSELSALOR 3") - objRadio.GetOffset() / 1000), "0.000")
                    objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                    objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                    objRadio.USBMod = False
                End If
                txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)
            End If

            If objTNC.ReadyState = ReadyState.Failed Then Log("*** " & objTNC.ErrorDescription & vbCr) Else Log("*** Ready" & vbCr)
        Catch ex As Exception
            Exceptions("PactorSELSALORSession.tmrStartup_Tick " & strTrace & ": " & Err.Description, True)
        End Try
        BringToFront()
    End Sub

    ''' <summary>
    ''' Closing is refused while Stop is enabled, that is during a call or a link.
    ''' </summary>
    Private Sub PactorSELSALOR_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If mnuStop.Enabled Then
            MsgBox("Not during an active link.", MsgBoxStyle.Exclamation)
            e.Cancel = True
            Exit Sub
        End If
        blnFormClosing = True
        Cursor = Cursors.WaitCursor
        tmrStartAutoConnect.Enabled = False
        objMain.UpdateMainStatusBar("No active session.", "", False)
    End Sub

    ''' <summary>
    ''' Releases B2Protocol, the radio and the TNC, saves the channel fields and the window
    ''' position, then opens the session type switched to or brings the main window forward.
    ''' </summary>
    Private Sub PactorSELSALOR_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
        If objRadio IsNot Nothing Then objRadio.CloseRadio()
        If objTNC IsNot Nothing Then objTNC.Close()
        Try
            If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Center Frequency", txtCenterFrequency.Text.Trim)
            If WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Pactor SELSALOR")
            blnActive = False
            If blnSwitchSessionType Then
                objMain.mnuStartSession.PerformClick()
            Else
                MainForeground()
            End If
        Catch
            Exceptions("PactorSELSALORSession.FormClosed exception: " & Err.Description, True)
        End Try
    End Sub

    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    Public Sub CloseSession() Implements Session.CloseSession
        Close()
    End Sub

    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        Return mnuStop.Enabled
    End Function

    Public Function Radio() As Radio Implements Session.Radio
        Return objRadio
    End Function

    Public Sub RemoteCallsign(strCallsign As String) Implements Session.RemoteCallsign
        txtRemoteCallsign.Text = strCallsign
    End Sub

    Public Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub StartAutomaticConnection(strCallsign As String, intFrequency As Integer, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "") Implements Session.StartAutomaticConnection

    End Sub

    Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
        Return False
    End Function

    ''' <summary>
    ''' True is idle (Start and the channel controls on, Stop and Abort off); False is calling or
    ''' connected, the reverse.
    ''' </summary>
    Private Sub SetStart(blnIdle As Boolean)
        mnuAbort.Enabled = Not blnIdle
        mnuStart.Enabled = blnIdle
        mnuStop.Enabled = Not blnIdle
        mnuChannelSelection.Enabled = blnIdle
        lblFavoriteChannels.Enabled = blnIdle
        cmbFavoriteChannels.Enabled = blnIdle
        btnSelectFavorite.Enabled = blnIdle
        btnAddToFavorites.Enabled = blnIdle
        btnRemoveFromFavorites.Enabled = blnIdle
        If objRadio IsNot Nothing Then objRadio.EnableALEscanning(blnIdle)
        pbTransfer.Value = 0
    End Sub

    Private Sub LogFile(strText As String)
        EventsLog("PTC " & strText, True)
    End Sub

    ''' <summary>
    ''' Begins an auto-connect run: loads the best channels when needed, tunes the first one and
    ''' starts its Waiting state; AutoConnectTimer then checks that it is free and calls.
    ''' </summary>
    Private Sub StartAutoConnect()
        If blnFormClosing OrElse objAutoConnect IsNot Nothing Then Exit Sub

        Try
            AutoConnectLog("Starting automatic connection")
            SetStart(False)
            If objBestChannel Is Nothing OrElse objBestChannel.NewStats Then
                If Not LoadBestChannels() OrElse objBestChannel Is Nothing Then
                    SetStart(True)
                    Exit Sub
                End If
            End If

            objAutoConnect = New Globals.AutoConnectEntry
            objAutoConnect.blnRadioOnly = blnRadioOnlySession
            Dim objChan = objBestChannel.BestAutoConnectChannel(blnRadioOnlySession, 0)
            If objChan IsNot Nothing AndAlso objChan.Callsign <> "" Then
                objAutoConnect.objChan = objChan
                SetChannel(objChan)
                AutoConnectLog("First channel to try is " & FormatHFChannel(objChan, True, True))
                mnuNextChan.Enabled = True
                objAutoConnect.enmChannelSkipState = Globals.ChannelSkipState.Waiting
                objAutoConnect.dttChannelSkip = Now
                lblChannelScan.Text = "Waiting for channel to settle"
            Else
                AutoConnectLog("There are no channels that meet your selection parameters.  Please click Settings/Auto-connect setup and review your settings.")
                StopAutoConnect()
            End If
        Catch
            Exceptions("PactorSELSALORSession.StartAutoConnect exception: " & Err.Description, True)
            If objAutoConnect IsNot Nothing Then StopAutoConnect() Else SetStart(True)
        End Try
    End Sub

    ''' <summary>
    ''' Ends an auto-connect run: saves the channel statistics and gives Start back.
    ''' </summary>
    Private Sub StopAutoConnect()
        If objAutoConnect Is Nothing Then Exit Sub
        AutoConnectLog("Stopping automatic connection")
        AutoConnectFinished()
        mnuNextChan.Enabled = False
        SetStart(True)
        lblChannelScan.Text = ""
    End Sub

    ''' <summary>
    ''' Writes one entry to the session box and to the events log; a bare CR ends a line.
    ''' </summary>
    Private Sub Log(strEntry As String)
        If strEntry Is Nothing Or blnFormClosing Then Exit Sub
        If txtPactorSession.InvokeRequired Then
            RunOnUiThread(Sub() Log(strEntry))
            Exit Sub
        End If
        Try
            AppendBoundedP2PSessionText(txtPactorSession, strEntry.Replace(vbCr, vbCrLf), objB2Protocol IsNot Nothing AndAlso objB2Protocol.B2PeerToPeer)
            EventsLog("PTC " & strEntry, True)
        Catch
        End Try
    End Sub

    Private Sub DisplayText(strText As String)
        txtPactorSession.AppendText(strText)
    End Sub

    Private Sub AutoConnectLog(strMessage As String)
        Log("*** Auto-Connect " & strMessage & vbCr)
    End Sub

    Private Sub InitProgressBar()
        If InvokeRequired Then
            RunOnUiThread(New MethodInvoker(AddressOf InitProgressBar))
            Exit Sub
        End If
        pbTransfer.Value = 0
        blnBinaryTransfer = False
    End Sub

    ''' <summary>
    ''' Closes out the current auto-poll entry: a session that reached FQ counts as a success;
    ''' otherwise the retry is scheduled (-1 only logs, 0 uses the default wait, any other value
    ''' overrides it), capped by the entry's interval.
    ''' </summary>
    Private Sub DisconnectAutoPoll(Optional intSpecifiedRetry As Integer = 0)
        If objCurrentAutoPollSession Is Nothing Then Exit Sub
        If objB2Protocol IsNot Nothing Then
            Dim blnReachedFQ As Boolean = objB2Protocol.ReachedFQ()
            objB2Protocol.ResetSession()
            If blnReachedFQ Then
                objCurrentAutoPollSession.dttLastSuccess = DateTime.Now
                objCurrentAutoPollSession.dttLastTry = DateTime.Now
                objCurrentAutoPollSession.intNumConnections += 1
                If objBestChannel IsNot Nothing Then objBestChannel.NoteGoodConnect(objCurrentAutoPollSession.strCurrentCallsign, objCurrentAutoPollSession.intFrequency, -1.0, 0, 0.0)
                LogFile("Completed successful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign)
            ElseIf intSpecifiedRetry = -1 Then
                LogFile("End of unsuccessful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign)
            Else
                Dim intSecondsToWait As Integer = intNoConnectRetryTime
                If intSpecifiedRetry <> 0 Then intSecondsToWait = intSpecifiedRetry
                If objCurrentAutoPollSession.intInterval < intSecondsToWait Then intSecondsToWait = objCurrentAutoPollSession.intInterval
                objCurrentAutoPollSession.dttNextRetry = DateTime.Now.AddSeconds(intSecondsToWait)
                LogFile("End of unsuccessful AutoPoll session to " & objCurrentAutoPollSession.strCurrentCallsign & " Retry in " & intSecondsToWait.ToString & " seconds.")
            End If
        End If
        WriteAutoPollingEntries("Pactor", aryPolling)
        objCurrentAutoPollSession = Nothing
    End Sub

    ''' <summary>
    ''' After a link ends, records a good or failed connect for the channel; an auto-connect run
    ''' then finishes or moves on to the next channel.
    ''' </summary>
    Private Sub DisconnectAutoConnection()
        Dim blnSuccess As Boolean = False
        Dim dblSessionSpeed As Double = 0
        If objB2Protocol IsNot Nothing Then
            blnSuccess = objB2Protocol.ReachedFQ()
            If objB2Protocol.TotalMessagesSent() + objB2Protocol.TotalMessagesReceived() > 0 Then dblSessionSpeed = objB2Protocol.SessionSpeed()
            objB2Protocol.ResetSession()
        End If
        Try
            If objAutoConnect Is Nothing Then
                If objBestChannel IsNot Nothing And strCallingCallsign <> "" And intCallingFrequency <> 0 Then
                    If blnConnected And blnSuccess Then
                        objBestChannel.NoteGoodConnect(strCallingCallsign, intCallingFrequency, dblSessionSpeed, 0, 0.0)
                    Else
                        objBestChannel.NoteFailedConnect(strCallingCallsign, intCallingFrequency, -1, 0, 0.0)
                    End If
                    objBestChannel.SaveChannelStats()
                End If
            ElseIf objAutoConnect.blnConnected And blnSuccess Then
                objBestChannel.NoteGoodConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, dblSessionSpeed, 0, 0.0)
                AutoConnectLog("Completed automatic connection.")
                AutoConnectFinished()
                mnuNextChan.Enabled = False
                SetStart(True)
            Else
                objBestChannel.NoteFailedConnect(objAutoConnect.objChan.Callsign, objAutoConnect.objChan.Frequency, -1, 0, 0.0)
                SelectNextAutoConnectChannel()
            End If
        Catch
            Exceptions("PactorSELSALORSession.DisconnectAutoConnection exception: " & Err.Description, True)
        End Try
        strCallingCallsign = ""
        intCallingFrequency = 0
        intTotalBytesForSession = 0
    End Sub

    ''' <summary>
    ''' Ends an auto-connect run and restarts the interval until the next one.
    ''' </summary>
    Private Sub AutoConnectFinished()
        If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()
        objAutoConnect = Nothing
        dttLastAutoConnect = Date.UtcNow
    End Sub

End Class

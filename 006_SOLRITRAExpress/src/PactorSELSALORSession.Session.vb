' PactorSELSALORSession members that no numbered piece holds: the Session interface, the form's
' component container, the Start/Stop menu state, the log, and starting and stopping auto-connect.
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
        InitializeComponent()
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

Option Compare Text
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Threading
Imports System.Web
Imports System.Net.Sockets
Imports NReco.PdfGenerator
Imports nsoftware.IPWorks
Imports Newtonsoft.Json
Imports System.Windows.Forms

Partial Public Class PactorSELSALORSession
    Inherits System.Windows.Forms.Form

    Implements Session

#Region "    Declarations"

    ''' <summary>
    ''' Checked first by tmrStartAutoConnect_Tick, so the countdown and auto-connect run only while
    ''' this is True.
    ''' </summary>
    Private blnActive As Boolean
    ''' <summary>
    ''' Set only by SetAES around its own change to mnuAES.Text, so mnuAES_SelectedIndexChanged
    ''' ignores that change instead of treating it as a user choice.
    ''' </summary>
    Private blnIgnoreAESchange As Boolean
    ''' <summary>
    ''' Set just before the form closes because the user picked another session type in
    ''' mnuSessionType, which marks that close as a switch.
    ''' </summary>
    Private blnSwitchSessionType As Boolean
    Private blnAllowHFAutoConnect As Boolean
    ''' <summary>
    ''' Held in UTC and compared with Date.UtcNow in the timer tick, so the countdown is measured
    ''' from this moment.
    ''' </summary>
    Private dttLastAutoConnect As DateTime
    Private objBestChannel As BestChannel
    Private aryPolling() As AutoPollEntry
    ''' <summary>
    ''' Not Nothing only while the auto-poll dialog is open; the timer tick returns early during
    ''' that time, so no auto-connect starts while polling is being edited.
    ''' </summary>
    Private objAutoPollSetup As DialogAutoPoll
    ''' <summary>
    ''' Always 0 or 2 to 4; 0 leaves txtPactorLevel blank.
    ''' </summary>
    Private intDisplayedPactorLevel As Integer

#End Region


#Region " Form stuff"

    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click

        ' A forecast needs a remote station, so a blank callsign does nothing.
        If txtRemoteCallsign.Text.Trim = "" Then Exit Sub

        Dim objForecast As New PropagationForecast(txtRemoteCallsign.Text.Trim, 10, 19)
        Dim objChannel As HFChannel

        Dim enmResult As DialogResult = objForecast.ShowDialog
        objChannel = objForecast.GetHFchannel
        objForecast.Dispose()
        If enmResult = Windows.Forms.DialogResult.OK Then

            ' A channel picked in the forecast is used only while mnuStart is enabled; otherwise
            ' the dialog result is dropped.
            If Not mnuStart.Enabled Then Exit Sub

            If objChannel Is Nothing Then
            Else

                ' IsNumeric can accept text that CInt still rejects, such as a number beyond
                ' Integer range. In that case the exception is logged, the user is told, and the
                ' channel is discarded without being set.
                Try

                    If IsNumeric(txtBearing.Text.Trim) Then objChannel.Bearing = CInt(txtBearing.Text.Trim)
                    If IsNumeric(txtRange.Text.Trim) Then objChannel.Range = CInt(txtRange.Text.Trim)

                Catch
                    Exceptions("PactorSELSALORSession.mnuForecast_Click exception: " & Err.Description, True)
                    MessageBox.Show("Bearing or Range field does not have a valid number", "Invalid number", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                ' The forecast channel's own bandwidth and mode are overwritten, so the session's
                ' bandwidth setting always decides between P2 and P3.
                If intChannelBandwidth = 500 Then
                    objChannel.BandWidth = 500
                    objChannel.Mode = "P2"
                Else
                    objChannel.BandWidth = 2400
                    objChannel.Mode = "P3"
                End If

                SetChannel(objChannel, True)
            End If

        End If


    End Sub

    Private Sub mnuAutoPolling_Click(sender As Object, e As EventArgs) Handles mnuAutoPolling.Click

        Dim aryModes() As Integer = {13, 15, 16, 17, 18, 19, 20}

        ' The dialog is given the current polling list, and the edited list is read back from it
        ' once it closes.
        objAutoPollSetup = New DialogAutoPoll("Pactor", aryModes, aryPolling)

        objAutoPollSetup.ShowDialog()

        aryPolling = objAutoPollSetup.GetAryPolling

        ' The polling mode is reread from the INI file under the current callsign, with Disabled
        ' as the default, so the label reflects what the dialog saved.
        enmEnablePolling = objINIFile.GetInteger(CallsignAndQualifier, "EnableHFPolling", HFAutoPolling.Disabled)

        Select Case enmEnablePolling
            Case HFAutoPolling.Disabled
                lblAutoConnect.Text = "Polling disabled"
            Case HFAutoPolling.EnabledAlways
                lblAutoConnect.Text = "Polling enabled"
            Case HFAutoPolling.EnabledIfNoInternet
                lblAutoConnect.Text = "Polling enabled if no Internet"
        End Select

        ' Clearing this reference lets the auto-connect timer resume.
        objAutoPollSetup.Dispose()
        objAutoPollSetup = Nothing

    End Sub

    Private Sub mnuSessionType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuSessionType.SelectedIndexChanged

        If blnFormClosing Then Exit Sub

        Dim strType As String = mnuSessionType.Text.Trim

        If strType <> Main.cmbSessionType.Text Then 'This prevents a redundent event from cmbSessionType_SelectedTextChanged
            EventsLog("Pactor session changing session type to " & strType, True)
            Main.cmbSessionType.Text = strType
            strCurrentSession = strType
            ' The flag marks the coming Close as a session-type switch rather than an ordinary
            ' exit.
            blnSwitchSessionType = True
            Me.Close()
        End If

    End Sub

    Private Sub PactorSELSALORSession_KeyPress(sender As Object, e As KeyPressEventArgs)

        CheckShortcut(e.KeyChar)

    End Sub

    Private Sub txtPactorSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPactorSession.KeyPress

        CheckShortcut(e.KeyChar)

    End Sub

    ''' <summary>
    ''' Letter case is ignored. Each key acts only if its menu item is enabled; otherwise nothing
    ''' happens. X closes the form with no check.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)

        Select Case Char.ToUpper(chrIn)
            Case "A"
                If mnuAbort.Enabled Then
                    mnuAbort_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "B"
                If mnuBestChan.Enabled Then
                    mnuBestChan_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "C"
                If mnuChannelSelection.Enabled Then
                    mnuChannelSelection_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "F"
                If mnuForecast.Enabled Then
                    mnuForecast_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "M"
                If mnuMap.Enabled Then
                    mnuMap_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "N"
                If mnuNextChan.Enabled Then
                    mnuNextChan_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "O"
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "S"
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                    Exit Sub
                End If
            Case "X"
                Me.Close()
        End Select

    End Sub

    Private Sub mnuMap_Click(sender As Object, e As EventArgs) Handles mnuMap.Click

        Dim objChannel As HFChannel

        ' Only the map title and the second flag differ between radio-only, post office and normal
        ' sessions; all three pass the same mode list.
        If blnRadioOnlySession Then
            objChannel = ShowSOLRITRAMap("Hybrid Pactor SOLRITRA Map", True, "10;11;12;13;14;15;16;17;18;19;20", txtRemoteCallsign.Text.Trim)
        ElseIf blnPostOfficeSession Then
            objChannel = ShowSOLRITRAMap("Pactor SOLRITRA Post Office Map", True, "10;11;12;13;14;15;16;17;18;19;20", txtRemoteCallsign.Text.Trim)
        Else
            objChannel = ShowSOLRITRAMap("Pactor SOLRITRA Map", False, "10;11;12;13;14;15;16;17;18;19;20", txtRemoteCallsign.Text.Trim)
        End If

        If objChannel Is Nothing Then
        Else
            ' As with the forecast, a map pick is applied only while no session is running
            ' (mnuStart enabled).
            If mnuStart.Enabled Then
                SetChannel(objChannel, True)
            End If
        End If

    End Sub

    Private Sub SetAES()

        blnIgnoreAESchange = True

        If blnPactorAES Then
            mnuAES.Text = "AES On"
        Else
            mnuAES.Text = "AES Off"
        End If

        blnIgnoreAESchange = False

    End Sub

    ''' <summary>
    ''' A negative quality means none is known, so the field is blanked and set to black on white.
    ''' </summary>
    Private Sub SetPathQuality(intQuality As Integer)

        If intQuality >= 0 Then
            txtQuality.Text = FormatPathQuality(intQuality)
            txtQuality.ForeColor = SelectQualityForegroundColor(intQuality)
            txtQuality.BackColor = SelectQualityBackgroundColor(intQuality)
        Else
            txtQuality.Text = ""
            txtQuality.ForeColor = Color.Black
            txtQuality.BackColor = Color.White
        End If

    End Sub

    Private Sub UpdatePactorLevelDisplay()

        Dim intPactorLevel As Integer

        ' A strMaxPactorLevel that is not numeric gives 0, which the overload below raises to 2,
        ' so it shows as P2.
        If Integer.TryParse(strMaxPactorLevel, intPactorLevel) Then
            UpdatePactorLevelDisplay(intPactorLevel)
        Else
            UpdatePactorLevelDisplay(0)
        End If

    End Sub

    Private Sub UpdatePactorLevelDisplay(intPactorLevel As Integer)

        ' Levels below 2 are raised to 2, so 0 and 1 both display as P2. Levels above 4 blank the
        ' field; for example, 5 gives an empty txtPactorLevel.
        If intPactorLevel < 2 Then intPactorLevel = 2

        If intPactorLevel <= 4 Then
            intDisplayedPactorLevel = intPactorLevel
            UpdatePactorSpeedDisplay()
        Else
            intDisplayedPactorLevel = 0
            txtPactorLevel.Text = ""
        End If

    End Sub

    Private Sub UpdatePactorSpeedDisplay()

        If intDisplayedPactorLevel < 2 OrElse intDisplayedPactorLevel > 4 Then
            txtPactorLevel.Text = ""
            Exit Sub
        End If

        ' For example, level 3 while calling shows "P3-C", and level 4 at speed level 7 shows
        ' "P4-7".
        txtPactorLevel.Text = "P" & intDisplayedPactorLevel.ToString & "-" & CurrentPactorSpeedIndicator()

    End Sub

    ''' <summary>
    ''' The order of checks matters: calling wins first. Then no TNC, no link direction or a non-ARQ
    ''' link gives D, and repeating gives R. Only after that is a speed level from 1 to 10 shown as
    ''' digits; any other value gives an empty suffix.
    ''' </summary>
    Private Function CurrentPactorSpeedIndicator() As String

        If blnCalling Then Return "C"
        If objTNC Is Nothing Then Return "D"
        If objTNC.TNCLinkDirection = LinkDirection.Calling OrElse objTNC.TNCLinkState = LinkState.Calling Then Return "C"
        If objTNC.TNCLinkDirection = 0 OrElse objTNC.TNCLinkStatus <> LinkStatus.ARQ Then Return "D"
        If objTNC.TNCLinkState = LinkState.Repeating Then Return "R"

        Dim intLevel As Integer = objTNC.TNCLinkSpeedLevel
        If intLevel >= 1 AndAlso intLevel <= 10 Then
            Return intLevel.ToString
        End If

        Return ""

    End Function

    Private Function PactorLevelFromChannelMode(strChannelMode As String) As Integer

        ' A Nothing mode is treated as empty and gives 0. The higher levels are tested first, so a
        ' mode string containing both "P4" and "P2" gives 4.
        Dim strMode As String = If(strChannelMode, "").ToUpperInvariant

        If strMode.Contains("P4") Then Return 4
        If strMode.Contains("P3") Then Return 3
        If strMode.Contains("P2") Then Return 2
        If strMode.Contains("P1") Then Return 1

        Return 0

    End Function

    Private Sub SetSelectedChannelPactorLevel(intPactorLevel As Integer)

        ' Any level outside 1 to 4 is stored as 0, which the display clamps to P2.
        If intPactorLevel >= 1 AndAlso intPactorLevel <= 4 Then
            intSelectedChannelPactorLevel = intPactorLevel
        Else
            intSelectedChannelPactorLevel = 0
        End If

        UpdatePactorLevelDisplay(intSelectedChannelPactorLevel)

    End Sub

    ''' <summary>
    ''' The order of preference is a selected channel level from 2 to 4, then strMaxPactorLevel if
    ''' it is from 2 to 4, and otherwise 2.
    ''' </summary>
    Private Function CurrentFavoritePactorLevel() As Integer

        If intSelectedChannelPactorLevel >= 2 AndAlso intSelectedChannelPactorLevel <= 4 Then
            Return intSelectedChannelPactorLevel
        End If

        Dim intFavoriteLevel As Integer = 0

        If Integer.TryParse(strMaxPactorLevel, intFavoriteLevel) Then
            If intFavoriteLevel >= 2 AndAlso intFavoriteLevel <= 4 Then
                Return intFavoriteLevel
            End If
        End If

        Return 2

    End Function

    ''' <summary>
    ''' Stored values from 2 to 4 are kept. The bandwidth value 500 maps to 2. 2300 or 2400 maps to
    ''' 4 when strMaxPactorLevel is "4", and to 3 otherwise. Anything else falls back to
    ''' CurrentFavoritePactorLevel; for example, 7 with no channel level and strMaxPactorLevel "3"
    ''' gives 3.
    ''' </summary>
    Private Function NormalizeFavoritePactorLevel(intStoredValue As Integer) As Integer

        If intStoredValue >= 2 AndAlso intStoredValue <= 4 Then
            Return intStoredValue
        End If

        If intStoredValue = 500 Then Return 2
        If intStoredValue = 2300 OrElse intStoredValue = 2400 Then
            If strMaxPactorLevel = "4" Then Return 4
            Return 3
        End If

        Return CurrentFavoritePactorLevel()

    End Function

    Private Sub mnuAES_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuAES.SelectedIndexChanged

        If blnIgnoreAESchange Or blnFormClosing Then Exit Sub

        ' mnuStop is enabled only while a connection is active, so AES can be changed only when
        ' idle.
        If Not mnuStop.Enabled Then
            Dim blnNewAESSetting As Boolean
            'Cannot change AES setting without restarting process
            If mnuAES.Text = "AES On" AndAlso Not HamUser() Then 'we don't allow Ham Users to use AES
                blnNewAESSetting = True
            Else
                blnNewAESSetting = False
            End If

            ' The INI file is written and the session restarted only when the setting actually
            ' changes, so picking the current value again does nothing.
            If blnNewAESSetting <> blnPactorAES Then
                blnPactorAES = blnNewAESSetting
                Call objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor AES", blnPactorAES)
                Call RestartSession(True)
            End If
        Else
            ' While connected, the combo box is reset to the current setting; the ignore flag
            ' stops this reset from running this handler again.
            SetAES()

            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
        End If


    End Sub


    Private Sub tmrStartAutoConnect_Tick(sender As Object, e As EventArgs) Handles tmrStartAutoConnect.Tick

        If ((Me Is Nothing OrElse blnActive = False) Or blnFormClosing) Then Exit Sub

        ' No countdown or connect while the poll dialog is open, before a best channel exists, or
        ' while an auto-poll session is running.
        If objAutoPollSetup IsNot Nothing Then
            Exit Sub
        ElseIf objBestChannel Is Nothing Then
        ElseIf objCurrentAutoPollSession IsNot Nothing Then
        Else

            Dim dblIntervalSinceLastConnect As Double = (Date.UtcNow - dttLastAutoConnect).TotalSeconds
            ' The remaining time is the interval in seconds minus the time since the last connect.
            ' For example, a 30 minute interval with 1700 s elapsed gives 1800 − 1700 = 100 s on
            ' the label.
            Dim dblTimedTillNextConnect As Double = 60 * intAutoConnectInterval - dblIntervalSinceLastConnect

            ' The label is blanked while an auto-connect is under way, when auto-connect is not
            ' allowed, or while a connection is active.
            If objAutoConnect IsNot Nothing Or blnAllowHFAutoConnect = False Or mnuStop.Enabled Then
                lblAutoConnect.Text = "" 'Connected or wrong session type
            ElseIf intAutoConnectInterval <= 0 Then
                lblAutoConnect.Text = "Time till next Auto-Connect = Disabled"
            ElseIf dblTimedTillNextConnect > 0 Then
                lblAutoConnect.Text = "Time till next Auto-Connect = " & FormatInterval(CInt(dblTimedTillNextConnect), False)
            Else
                ' The timer is stopped while StartAutoConnect runs, so a tick arriving during that
                ' call cannot start a second connect. It is restarted afterwards.
                tmrStartAutoConnect.Enabled = False
                lblAutoConnect.Text = "Time till next Auto-Connect = 00:00"
                Call StartAutoConnect()
                tmrStartAutoConnect.Enabled = True
            End If
        End If

    End Sub

    Public Delegate Sub UpdateProgressEventHandler()

#End Region

End Class

' TwArdopSession members in this file: sending host-mode frames, closing the serial port and the
' radio, the favourite and best-channel lists, the channel fields' handlers, the poll
' timer and the form's closing.
Imports System.IO.Ports
Imports System.Threading

Partial Public Class TwArdopSession

    ''' <summary>
    ''' Set by the first Activated event, so the TNC is set up only once.
    ''' </summary>
    Private blnActivated As Boolean
    Private bytLastFrameSent() As Byte
    Private intRepeatCount As Integer

    ''' <summary>
    ''' Builds a host frame the way Command does and writes it at once with its CRC, in or out of
    ''' host mode; used to take a TNC left in host mode back out of it.
    ''' </summary>
    Private Sub CommandForce(strCommand As String, Optional intChannel As Byte = &H20, Optional bytOpcode As Byte = &H0)
        Dim bytCmd((strCommand.Length + 6)) As Byte
        bytCmd(0) = &HAA
        bytCmd(1) = &HAA
        bytCmd(2) = intChannel
        bytCmd(3) = bytOpcode
        bytCmd(4) = CByte(strCommand.Length - 1)
        For i As Integer = 0 To strCommand.Length - 1
            bytCmd(i + 5) = CByte(Asc(strCommand.Chars(i)))
        Next
        Dim bytCrc() As Byte = ComputeCRC(bytCmd, bytCmd.Length - 1)
        bytCmd(bytCmd.Length - 2) = bytCrc(0)
        bytCmd(bytCmd.Length - 1) = bytCrc(1)
        Globals.ArdopLog("Out forced: " & strCommand & " (" & Globals.ByteArrayToHexString(bytCmd, "-", 0) & ")", True)
        Try
            objSerialPort.Write(bytCmd, 0, bytCmd.Length)
        Catch
            Globals.Exceptions("[TwArdopSession.CommandForce] Error writing to serial port: " & Err.Description, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the next queued frame (commands before data), or with blnRepeatLast the last frame
    ''' again. A new frame gets the alternating sequence bit and its CRC; it is not sent until the
    ''' previous one was acknowledged. Returns True only when a new frame went out.
    ''' </summary>
    Private Function SendNextFrame(blnRepeatLast As Boolean, blnLogRepeat As Boolean) As Boolean
        Static blnSentDataAlternator As Boolean = True

        If objSerialPort Is Nothing OrElse Not objSerialPort.IsOpen Then Return False

        If blnRepeatLast Then
            If bytLastFrameSent Is Nothing Then Return False
            intRepeatCount += 1
            If intRepeatCount >= 10 Then
                Globals.ArdopLog("No host mode frame acknowledged after 10 repeats", True)
                Return False
            End If
            If blnLogRepeat Then Globals.ArdopLog("Repeat host frame (" & Globals.ByteArrayToHexString(bytLastFrameSent, "-", 0) & ")", True)
            blnAcknowledged = False
            Try
                objSerialPort.Write(bytLastFrameSent, 0, bytLastFrameSent.Length)
            Catch
                Globals.Exceptions("[TwArdopSession.SendNextFrame] " & Err.Description, False)
            End Try
            Return False
        End If

        If Not blnAcknowledged Then Return False

        Dim bytFrame() As Byte
        If queCommands.Count > 0 Then
            bytFrame = queCommands.Dequeue()
        ElseIf queOutbound.Count > 0 Then
            bytFrame = queOutbound.Dequeue()
        Else
            Return False
        End If

        ' The high bit of the opcode alternates between new frames; a frame that already has it
        ' set (the poll frame) restarts the sequence.
        If bytFrame(3) >= &H80 Then blnSentDataAlternator = True
        If blnSentDataAlternator Then bytFrame(3) = bytFrame(3) Or CByte(&H80)
        blnSentDataAlternator = Not blnSentDataAlternator

        Dim bytCrc() As Byte = ComputeCRC(bytFrame, bytFrame.Length - 1)
        bytFrame(bytFrame.Length - 2) = bytCrc(0)
        bytFrame(bytFrame.Length - 1) = bytCrc(1)

        ' Every AA after the sync pair is followed by a 00, as AssembleReceivedHostFrame expects.
        Dim lstStuffed As New List(Of Byte)
        For i As Integer = 0 To bytFrame.Length - 1
            lstStuffed.Add(bytFrame(i))
            If i > 1 AndAlso bytFrame(i) = &HAA Then lstStuffed.Add(0)
        Next
        bytLastFrameSent = lstStuffed.ToArray()
        intRepeatCount = 0
        blnAcknowledged = False
        dttReplyTimer = Now
        Try
            objSerialPort.Write(bytLastFrameSent, 0, bytLastFrameSent.Length)
        Catch
            Globals.Exceptions("[TwArdopSession.SendNextFrame] " & Err.Description, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Queues up to 128 bytes of session data as a host frame on the data channel (33), opcode 0,
    ''' with two CRC slots that SendNextFrame fills.
    ''' </summary>
    Private Sub PostDataPacket(bytData() As Byte)
        If Not blnHostMode Then
            Globals.ArdopLog("PostDataPacket: not in host mode", True)
            Exit Sub
        End If
        Dim bytFrame(bytData.Length + 6) As Byte
        bytFrame(0) = &HAA
        bytFrame(1) = &HAA
        bytFrame(2) = 33
        bytFrame(3) = 0
        bytFrame(4) = CByte(bytData.Length - 1)
        Array.Copy(bytData, 0, bytFrame, 5, bytData.Length)
        queOutbound.Enqueue(bytFrame)
        intBytesQueued += bytData.Length
    End Sub

    ''' <summary>
    ''' Closes the TNC's serial port; with blnExitHostMode a TNC in host mode is first told to leave
    ''' it.
    ''' </summary>
    Private Sub CloseSerialPort(blnExitHostMode As Boolean)
        If objSerialPort Is Nothing Then Exit Sub
        Try
            If objSerialPort.IsOpen Then
                If blnExitHostMode And blnHostMode Then
                    CommandForce("JHOST0", 32, 1)
                    Thread.Sleep(200)
                End If
                objSerialPort.DiscardInBuffer()
                objSerialPort.DiscardOutBuffer()
                objSerialPort.Close()
                Thread.Sleep(intComCloseTime)
            End If
            objSerialPort.Dispose()
            RecordSerialPortDiagnostic("ARD", strTwArdopSerialPort, "-")
        Catch
            Globals.Exceptions("[TwArdopSession.CloseSerialPort] " & Err.Description, False)
        End Try
        blnHostMode = False
        objSerialPort = Nothing
    End Sub

    Private Sub CloseRadio()
        If objRadio IsNot Nothing Then
            objRadio.CloseRadio()
            objRadio = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows the TNC's computer speed test result.
    ''' </summary>
    Private Sub BtechLog(strText As String)
        Log("*** " & strText & vbCr)
        MsgBox(strText, MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Loads the favourites file of the session type into the combo box and shows the first entry.
    ''' </summary>
    Private Sub SetupFavoriteChannelList()
        blnFavoritesInitialized = False
        Dim strFavoriteChannels() As String
        If blnPeerToPeer Then
            strFavoriteChannels = GetFavoriteChannels("Ardop P2P Favorites.dat", False)
        Else
            strFavoriteChannels = GetFavoriteChannels("Ardop SELSALOR Favorites.dat", True)
        End If
        cmbFavoriteChannels.Items.Clear()
        For i = 0 To strFavoriteChannels.Count - 1
            cmbFavoriteChannels.Items.Add(strFavoriteChannels(i))
        Next
        If strFavoriteChannels.Count > 0 Then
            cmbFavoriteChannels.Text = strFavoriteChannels(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If
        blnFavoritesInitialized = True
    End Sub

    ''' <summary>
    ''' Looks up each favourite's current path quality and rewrites the entries whose quality
    ''' changed.
    ''' </summary>
    Private Sub RecomputeFavoritesPaths()
        If blnFormClosing Then Exit Sub
        Dim strChannel As String = ""
        Dim strRmtCallsign As String = "", strCenterFrequency As String = ""
        Dim strRadioOne As String = "", strRadioTwo As String = ""
        Dim intPathQuality As Integer, intCurrPathQuality As Integer
        Dim intFavoriteBandwidth As Integer
        For intChan = 0 To cmbFavoriteChannels.Items.Count - 1
            Try
                strChannel = cmbFavoriteChannels.Items(intChan).ToString
                ParseFavoriteChannel(strChannel, strRmtCallsign, strCenterFrequency, intFavoriteBandwidth, intCurrPathQuality, strRadioOne, strRadioTwo)
                If intFavoriteBandwidth = 0 Then intFavoriteBandwidth = 2500
                intPathQuality = LookupChannelPathQuality(strRmtCallsign, strCenterFrequency)
                If intPathQuality <> intCurrPathQuality Then
                    cmbFavoriteChannels.Items(intChan) = FormatFavoriteChannel(strRmtCallsign, strCenterFrequency, intFavoriteBandwidth, intPathQuality, strRadioOne, strRadioTwo)
                End If
            Catch
                If blnFormClosing Then Exit Sub
                Exceptions("TwArdopSession.RecomputeFavoritesPaths (" & strChannel & ") Exception: " & Err.Description, True)
            End Try
        Next
        blnRecomputeFavoritePaths = False
    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        If blnFavoritesInitialized Then SelectFavoriteChannel()
    End Sub

    Private Sub btnSelectFavorite_Click(sender As Object, e As EventArgs) Handles btnSelectFavorite.Click
        If blnFormClosing Then Exit Sub
        SelectFavoriteChannel()
    End Sub

    ''' <summary>
    ''' Puts the callsign and centre frequency shown, with the channel bandwidth and the path
    ''' quality, at the top of the favourites once confirmed, and rewrites the favourites file.
    ''' </summary>
    Private Sub btnAddToFavorites_Click(sender As Object, e As EventArgs) Handles btnAddToFavorites.Click
        If blnFormClosing Then Exit Sub
        Dim strCallsign As String = txtRemoteCallsign.Text
        Dim strFrequency As String = txtCenterFrequency.Text
        If strCallsign <> "" And strFrequency <> "" Then
            Dim strChannel As String = FormatFavoriteChannel(strCallsign, strFrequency, intChannelBandwidth, LookupChannelPathQuality(strCallsign, strFrequency), "", "")
            If CheckFavoriteEntry(cmbFavoriteChannels, strChannel) = False Then
                If MessageBox.Show("Add " & StripPathQuality(strChannel) & " to favorites?", "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    cmbFavoriteChannels.Items.Insert(0, strChannel)
                    cmbFavoriteChannels.Text = strChannel
                    StoreFavoriteChannelList()
                End If
            Else
                MessageBox.Show("You already have an entry for this channel in your favorites list")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the favourite shown once confirmed, applies the first one left and rewrites the file.
    ''' </summary>
    Private Sub btnRemoveFromFavorites_Click(sender As Object, e As EventArgs) Handles btnRemoveFromFavorites.Click
        If blnFormClosing Then Exit Sub
        If cmbFavoriteChannels.Items.Count = 0 Then Exit Sub
        Dim strChannel As String = cmbFavoriteChannels.Text
        If strChannel = "" Then Exit Sub
        If MessageBox.Show("Remove " & StripPathQuality(strChannel) & " from favorites?", "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            cmbFavoriteChannels.Items.Remove(cmbFavoriteChannels.SelectedItem)
            If cmbFavoriteChannels.Items.Count > 0 Then
                cmbFavoriteChannels.Text = cmbFavoriteChannels.Items(0).ToString
                SelectFavoriteChannel()
            Else
                cmbFavoriteChannels.Text = ""
            End If
            StoreFavoriteChannelList()
        End If
    End Sub

    Private Sub StoreFavoriteChannelList()
        If blnPeerToPeer Then
            StoreFavorites(cmbFavoriteChannels, "Ardop P2P Favorites.dat")
        Else
            StoreFavorites(cmbFavoriteChannels, "Ardop SELSALOR Favorites.dat")
        End If
    End Sub

    ''' <summary>
    ''' Applies the favourite in the combo box: its bandwidth when the TNC supports it, then the
    ''' callsign, centre and dial frequency, bearing and quality, and tunes B2Protocol and the radio.
    ''' </summary>
    Private Sub SelectFavoriteChannel()
        Dim strCallsign As String = "", strCenterFrequency As String = ""
        Dim strRadioOne As String = "", strRadioTwo As String = ""
        Dim intFavoriteBandwidth As Integer, intPathQuality As Integer
        If cmbFavoriteChannels.Items.Count = 0 Or cmbFavoriteChannels.Text = "" Then Exit Sub
        ParseFavoriteChannel(cmbFavoriteChannels.Text, strCallsign, strCenterFrequency, intFavoriteBandwidth, intPathQuality, strRadioOne, strRadioTwo)
        If IsSupportedArdopBandwidth(intFavoriteBandwidth) Then
            intChannelBandwidth = intFavoriteBandwidth
            SendArdopBandwidthCommand(intChannelBandwidth)
        End If
        UpdateBandwidthControls()
        txtRemoteCallsign.Text = strCallsign
        blnSelectingFavoriteChannel = True
        Try
            txtCenterFrequency.Text = strCenterFrequency
        Finally
            blnSelectingFavoriteChannel = False
        End Try
        txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "") - 1.5, "0.000")
        txtBearing.Text = LookupChannelBearing(strCallsign)
        SetPathQuality(intPathQuality)
        If KHzToHz(txtCenterFrequency.Text) > 0 Then
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            If objRadio IsNot Nothing Then
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True, 0)
                objRadio.USBMod = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a path quality in its colours; a negative (unknown) quality empties the box.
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

    ''' <summary>
    ''' Leaving the centre frequency shows it with three decimals; text that is no number becomes 0.000.
    ''' </summary>
    Private Sub txtCenterFrequency_Leave(sender As Object, e As EventArgs) Handles txtCenterFrequency.Leave
        If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"
        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, ""), "0.000")
    End Sub

    ''' <summary>
    ''' A centre frequency typed from 1.8 MHz up to 450 MHz sets the dial 1.5 kHz lower and tunes
    ''' B2Protocol and the radio; below that the dial is cleared. A favourite being applied tunes itself.
    ''' </summary>
    Private Sub txtCenterFrequency_TextChanged(sender As Object, e As EventArgs) Handles txtCenterFrequency.TextChanged
        If blnSelectingFavoriteChannel Then Exit Sub
        Dim strCenterFreq As String = txtCenterFrequency.Text.Trim
        If KHzToHz(strCenterFreq) < 1800000 Then
            txtDialFrequency.Clear()
        ElseIf KHzToHz(strCenterFreq) < 450000000 Then
            txtDialFrequency.Text = Format((KHzToHz(strCenterFreq) / 1000) - 1.5, "0.000")
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            If objRadio IsNot Nothing Then
                objRadio.SetFrequency(KHzToHz(strCenterFreq), "", True, 0)
                objRadio.USBMod = False
            End If
        End If
    End Sub

    Private Sub txtDialFrequency_Click(sender As Object, e As EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub
        txtCenterFrequency.Focus()
    End Sub

    ''' <summary>
    ''' Leaving the callsign looks up its bearing and empties the quality, which was the last station's.
    ''' </summary>
    Private Sub txtRemoteCallsign_Leave(sender As Object, e As EventArgs) Handles txtRemoteCallsign.Leave
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        SetPathQuality(-1)
    End Sub

    Private Sub mnuBestChannelSetup_Click(sender As Object, e As EventArgs) Handles mnuBestChannelSetup.Click
        If blnFormClosing Then Exit Sub
        Dim objSetup As New BestChannelSetup("ARDOP")
        If objSetup.ShowDialog() = DialogResult.OK Then LoadBestChannels()
    End Sub

    ''' <summary>
    ''' Runs on the form's thread every 100 ms: polls the TNC in host mode, enables Start once the
    ''' TNC is ready, sends a scheduled disconnect, advances the best-channel scan, and hands the
    ''' TNC's status, data and progress queues to the form and B2Protocol.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        If Not blnActive Or blnFormClosing Then Exit Sub

        ' Mono raises no DataReceived event for a serial port; there the port is read on this tick.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen AndAlso objSerialPort.BytesToRead > 0 Then OnFrameDataReceived(objSerialPort, Nothing)
        If Not Poll() Then Exit Sub

        If Now >= dttEnableStart Then
            dttEnableStart = Date.MaxValue
            blnInitializingTNC = False
            EnableStart(True)
            Log("*** Ready to start calling." & vbCr)
        End If

        If dttDisconnect <> Date.MaxValue AndAlso (intPendingOutputBytes = 0 Or dttDisconnect < Now) Then
            dttDisconnect = Date.MaxValue
            TNCCommandToSend("DISCONNECT")
        End If

        While queTNCStatus.Count > 0
            Dim strStatus As String = queTNCStatus.Dequeue.ToString
            Select Case strStatus.Chars(0)
                Case "A"c
                    lblBusy.ForeColor = If(strStatus = "AChannel Busy", Color.Red, lblStatus.ForeColor)
                    lblBusy.Text = strStatus.Substring(1)
                Case "B"c
                    lblBusy.Text = strStatus.Substring(1)
                Case "C"c
                    OnNewLinkStatus(strStatus.Substring(1))
                Case "D"c
                    OnNewConnection()
                Case "F"c
                    OnLinkFault(strStatus.Substring(1))
            End Select
        End While

        ' Best-channel scan: Waiting lasts the settle time, Checking succeeds after the free time
        ' without busy and enables Start; busy while Checking moves on to the next best channel.
        If enmChannelSkipState = ChannelSkipState.Waiting AndAlso Now.Subtract(dttChannelSkip).TotalSeconds > intBestChanChannelSettleTime Then
            enmChannelSkipState = ChannelSkipState.Checking
            dttChannelSkip = Now
            lblChannelScan.Text = "Checking free channel"
        ElseIf enmChannelSkipState = ChannelSkipState.Checking Then
            If Now.Subtract(dttChannelSkip).TotalSeconds > intBestChanFreeSeconds Then
                enmChannelSkipState = ChannelSkipState.Idle
                EnableStart(True)
                lblChannelScan.Text = "Found free channel. Scanning completed.  Listen before transmitting."
            ElseIf blnBusy Then
                SelectNextBestChannel()
            End If
        End If

        While queTNCData.Count > 0 And objB2Protocol IsNot Nothing
            objB2Protocol.B2DataReceived(queTNCData.Dequeue)
        End While

        While queBufferStatus.Count > 0
            lblProgress.Text = GetString(queBufferStatus.Dequeue, 0, -1)
        End While
    End Sub

    ''' <summary>
    ''' Saves the channel fields for the session type, takes the TNC out of host mode and closes the
    ''' port and the radio, and returns the main window to no session.
    ''' </summary>
    Private Sub TwArdopSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        blnFormClosing = True
        tmrPoll.Enabled = False
        If objB2Protocol IsNot Nothing Then objB2Protocol.Close()
        ArdopLog("Timewave PK-Link session form closing", True)
        If Me.WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Ardop")
        Dim strKey As String = If(blnPeerToPeer, "Ardop P2P ", "Ardop SELSALOR ")
        objINIFile.WriteString(CallsignAndQualifier, strKey & "Remote Callsign", txtRemoteCallsign.Text.Trim)
        objINIFile.WriteString(CallsignAndQualifier, strKey & "Center Frequency", txtCenterFrequency.Text.Trim)
        objINIFile.WriteInteger(CallsignAndQualifier, strKey & "Channel Bandwidth", intChannelBandwidth)
        objINIFile.WriteString(CallsignAndQualifier, strKey & "Bearing", txtBearing.Text.Trim)
        CloseSerialPort(True)
        CloseRadio()
        If objBestChannel IsNot Nothing Then objBestChannel.SaveChannelStats()
        strCurrentSession = ""
        objMain.UpdateMainStatusBar("No active session.", Nothing, False)
        MainForeground()
        blnActive = False
    End Sub

    Private Sub mnuBestChan_Click(sender As Object, e As EventArgs) Handles mnuBestChan.Click
        If blnFormClosing Then Exit Sub
        If LoadBestChannels() Then
            SelectNextBestChannel()
        End If
    End Sub

End Class

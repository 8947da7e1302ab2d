Option Compare Text

Imports System.Text
Imports System.Threading

''' <summary>
''' Session window for one TNC on one serial port. A 50 ms timer polls the TNC, moves data between
''' its queues and the B2 protocol, and updates the menus and status bar.
''' </summary>
Public Class PactorSession

    'Most traffic only goes in one direction at a time (half duplex)
    '  We do not monitor of traffic flow.  We simply turn around the link when the BBS is through sending.
    '  We do not monitor for busy or abort from the PTC controller... Retries will clear that.
    '  We do not handle multiple sessions over the same serial port.
    '    There is no concept of a 'TNC controller' to use in parallel.

    Dim blnActive As Boolean 'We seem to be created but not active or running
    Dim blnConnected As Boolean
    Dim blnCloseSession As Boolean
    Dim blnPactorFECId As Boolean

    Dim blnEnableMenu As Boolean
    Dim blnNewConnection As Boolean
    Dim blnNewDisconnection As Boolean
    Dim blnSuppressEcho As Boolean

    Dim dttActivity As Date

    Public Enum BusyState
        Unknown
        Busy
        Free
    End Enum
    Dim enmBusyState As BusyState

    Dim intBytesIn As Integer
    Dim intBytesOut As Integer

    Dim WithEvents objB2Protocol As B2Protocol

    Dim WithEvents objRadio As Radio

    Friend WithEvents objTNC As IPactorTNC

    Dim strRemoteCallsign As String

    Public Function Active() As Boolean
        Active = blnActive
    End Function

    ''' <summary>
    ''' The text box gets CR turned into CRLF. The event log gets the text unchanged.
    ''' </summary>
    Private Sub Log(ByVal strEntry As String)
        txtPactorSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
        EventsLog("PTC " & strEntry)
    End Sub

    Private Sub mnuChannelSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannelSelection.Click
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") = True Then
            Dim objChannels As New ChannelsSelector
            Dim selectedChannel As HFChannel
            selectedChannel = objChannels.ShowSelector(10, 19, objRadio)
            ' Only a channel above 1800000 Hz replaces the callsign and frequencies. Otherwise the
            ' boxes keep their current values.
            If selectedChannel.Frequency > 1800000 Then
                txtRemoteCallsign.Text = selectedChannel.Callsign
                ' Channel frequencies are in Hz. For example, 7103500 shows as 7103.500 with a
                ' dial of 7102.000.
                txtCenterFrequency.Text = Format(selectedChannel.Frequency / 1000, "0.000")
                txtDialFrequency.Text = Format(CDbl(txtCenterFrequency.Text) - 1.5, "0.000")
            End If
        Else
            MsgBox("SOLRITRA channels data not found...", MsgBoxStyle.Information)
        End If

        ' The radio is retuned from the center box even when no channel was chosen or the channel
        ' file is missing.
        If KHzToHz(txtCenterFrequency.Text) > 0 Then
            If objRadio Is Nothing Then objRadio = New Radio
            objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text))
        End If

    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuTNCSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click

        '  Restart each component of the Pactor Session
        If Not blnConnected Then
            ' Setup is offered only while no call is connected. OK restarts the session with the
            ' new settings.
            Dim objSetup As New PactorSetup("Tortatra")
            If objSetup.ShowDialog = Windows.Forms.DialogResult.OK Then RestartSession()
        Else
            MsgBox("Not while connected...", MsgBoxStyle.Information)
        End If

    End Sub

    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click

        '  Validate the remote callsign
        If objSELSALORInterop.IsSHARESorMARScallsign(strMyCallsign) Then
            If Not objSELSALORInterop.IsSHARESorMARScallsign(txtRemoteCallsign.Text) Then
                MsgBox("A valid MARS callsign is required...", MsgBoxStyle.Information)
                txtRemoteCallsign.Focus()
                Exit Sub
            End If
        Else
            If Not IsValidCallsign(txtRemoteCallsign.Text) Then
                MsgBox("A valid amateur callsign is required...", MsgBoxStyle.Information)
                txtRemoteCallsign.Focus()
                Exit Sub
            End If
        End If

        '  Validate the supplied frequency
        If KHzToHz(txtDialFrequency.Text) < 1800000 Or KHzToHz(txtDialFrequency.Text) > 450000000 Then
            MsgBox("Frequency out of range!  Enter center frequency in KHz", MsgBoxStyle.Information, "Frequency out of Range")
            Exit Sub
        End If

        '  Warn on busy, if necessary
        If lblBusy.Text.IndexOf("Busy") > -1 Then
            If MsgBox("The channel appears busy... Continue with Connect?", MsgBoxStyle.YesNo, "Busy Channel!") = MsgBoxResult.No Then Exit Sub
        End If

        '  Call
        If Not objTNC Is Nothing Then
            ' This replaces, rather than appends to, the session trace for the new call.
            txtPactorSession.Text = "*** Calling " & txtRemoteCallsign.Text.Trim & vbCrLf
            objTNC.Connect(txtRemoteCallsign.Text.Trim)

            '  Disable conflicting menu items
            mnuSetup.Enabled = False
            mnuChannelSelection.Enabled = False
            mnuStart.Enabled = False
            mnuStop.Enabled = True
        End If

    End Sub

    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click

        '  Disable the button
        mnuStop.Enabled = False

        '  Ask the TNC to do its disconnect thing
        If Not objTNC Is Nothing Then
            objTNC.ClearOutboundBuffers()   'SOLRITRA Express does not allow retransmission of data that has already been transmitted.
            objTNC.Break()
            ' This blocks the UI thread, and with it the poll timer, for one second between Break
            ' and Disconnect.
            Thread.Sleep(1000)
            objTNC.Disconnect()
        End If

        mnuStop.Enabled = True

    End Sub

    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        '  This call comes as a measure to clean up the call
        objTNC.Disconnect()
        objTNC.Disconnect()
        ' Emptying both queues keeps the next tick from feeding leftover blocks to the protocol or
        ' the trace.
        objTNC.DataReceived.Clear()
        objTNC.DataEchoedAsSent.Clear()
    End Sub

    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
        objTNC.DataToSend(bytData)
    End Sub

    Private Sub OnB2Disconnect(ByVal Delay As Integer, ByVal Break As Boolean) Handles objB2Protocol.B2Disconnect
        '  We are ignoring the signaled desire to Break.  Instead, we wait for the session to end 
        '  naturally or else time out long before we attempt to promote a command.
        '  This prevents two end of Rx Breaks from tangling each other up.
        objTNC.Disconnect()
    End Sub

    Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log
        '  In case a central logging function is needed
        Log(strText)
    End Sub

    Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2SendingBinary
        'Set a flag to quiet down user noise while sending blocks of data
        blnSuppressEcho = blnValue
    End Sub

    Private Sub OnCheckTNCLinkDirection() Handles objTNC.CheckTNCLinkDirection
        lblDirection.Text = objTNC.TNCLinkDirection.ToString()

        '  Check for immediate disconnection request
        If lblDirection.Text.IndexOf("Disconnected") > -1 Then blnNewDisconnection = True

    End Sub

    Private Sub OnCheckTNCLinkOffset() Handles objTNC.CheckTNCLinkOffset

    End Sub

    Private Sub OnCheckTNCLinkRate() Handles objTNC.CheckTNCLinkRate
        ' Reads the label text that OnCheckTNCLinkDirection last set. Under Option Compare Text
        ' this comparison ignores case, but the IndexOf checks elsewhere do not.
        If lblDirection.Text <> "Disconnected" Then
            '  Clear the Channel Busy and Free statement while connected
            lblBusy.Text = ""
            lblFree.Text = "P" & objTNC.TNCLinkRate.ToString
        End If
    End Sub

    Private Sub OnCheckTNCLineState() Handles objTNC.CheckTNCLinkState
        If Not objTNC.TNCLinkState = LinkState.Standby Then
            lblState.Text = objTNC.TNCLinkState.ToString()
        Else
            '  Remove the communications state during standby...
            lblState.Text = ""
        End If
    End Sub

    Private Sub OnCheckTNCLineStatus() Handles objTNC.CheckTNCLinkStatus
        ' The three standby statuses map onto the busy state and clear the status label. Any other
        ' status leaves enmBusyState unchanged and shows its name.
        If objTNC.TNCLinkStatus = LinkStatus.Standby Then
            lblStatus.Text = ""
            blnEnableMenu = True
            enmBusyState = BusyState.Unknown
        ElseIf objTNC.TNCLinkStatus = LinkStatus.StandbyBusy Then
            lblStatus.Text = ""
            blnEnableMenu = True
            enmBusyState = BusyState.Busy
        ElseIf objTNC.TNCLinkStatus = LinkStatus.StandbyIdle Then
            lblStatus.Text = ""
            blnEnableMenu = True
            enmBusyState = BusyState.Free
        Else
            lblStatus.Text = objTNC.TNCLinkStatus.ToString()
        End If
    End Sub

    Private Sub OnConnected(ByVal strRemoteCallsign As String) Handles objTNC.OnConnected
        '  We have connected to the SOLRITRA Gateway station
        EventsLog("")
        ' Resetting the activity time here makes the 90 second timeout count from the moment of
        ' connection.
        dttActivity = Now
        intBytesIn = 0
        intBytesOut = 0
        ' The parameter hides the field of the same name, so Me. is needed to store it.
        Me.strRemoteCallsign = strRemoteCallsign
        blnConnected = True
        blnNewConnection = True
        blnSuppressEcho = False
        objB2Protocol.B2OnConnected(strRemoteCallsign, False)
    End Sub

    Private Sub OnDisconnected() Handles objTNC.OnDisconnected
        '  We are no longer connected to the SOLRITRA Gateway station
        blnConnected = False
        blnNewDisconnection = True
        blnSuppressEcho = False
        objB2Protocol.B2OnDisconnected()
        blnRefreshRequest = True
    End Sub

    Private Sub OnRadioCommand(ByVal bytCommand() As Byte) Handles objRadio.RadioCommand
        objTNC.SendRadioCommand(bytCommand)      'pass the queued radio command to the TNC
    End Sub

    Private Sub Pactor_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Application.DoEvents()
        Static blnActivated As Boolean
        ' Activated fires on every focus change. The Static flag limits setup to the first
        ' activation of this form instance.
        If Not blnActivated Then
            blnActivated = True

            '  We have been created.  With the window open, begin making things happen
            Me.Text = "Pactor Session - STANDBY - Initializing the Pactor controller..."

            '  Ask for setup if serial port or TNC type is not assigned
            If strPactorSerialPort = "" Or strPactorTNCType = "" Then
                Dim objSetup As New PactorSetup("Tortatra")
                If objSetup.ShowDialog = Windows.Forms.DialogResult.OK Then RestartSession()

            End If
            ' Check again after the setup dialog. If either value is still empty, the session
            ' cannot run, so the form closes.
            If strPactorSerialPort = "" Or strPactorTNCType = "" Then
                Me.Close()
                Exit Sub
            End If

            '  Create a new Pactor protocol to handle negotiation
            objB2Protocol = New B2Protocol

            '  Create a new TNC object according to the type specified
            If strPactorTNCType.StartsWith("PTC-II") Then
                objTNC = New PactorSCS(False)

                '  Enable the Start menu
                mnuStart.Enabled = True
                Me.Text = "Pactor Session"
            End If

            '  Select the default frequency
            If objRadio Is Nothing Then objRadio = New Radio
            ' The saved center frequency is sent to the radio only when it is above 1800000 Hz.
            If KHzToHz(txtCenterFrequency.Text) > 1800000 Then objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text))
        End If

    End Sub

    Private Sub Pactor_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        '  Close the Pactor TNC object
        If Not objTNC Is Nothing Then
            objTNC.Close()
        End If

        '  Close the Radio Controller object
        If Not objRadio Is Nothing Then
            objRadio.CloseRadio()
        End If
        ' Settings are saved after the TNC and radio have been closed.
        objINIFile.WriteString("Pactor SELSALOR", "Remote Callsign", txtRemoteCallsign.Text.Trim)
        objINIFile.WriteString("Pactor SELSALOR", "Center Frequency", txtCenterFrequency.Text.Trim)

        '  Save the last position of this window
        intSessionTop = Me.Top
        intSessionLeft = Me.Left
        intSessionWidth = Me.Width
        intSessionHeight = Me.Height
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Session Form", "Top", Me.Top)
            objINIFile.WriteInteger("Session Form", "Left", Me.Left)
            objINIFile.WriteInteger("Session Form", "Width", Me.Width)
            objINIFile.WriteInteger("Session Form", "Height", Me.Height)
            objINIFile.Flush()
        End If
        blnActive = False
    End Sub

    Private Sub Pactor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me.Cursor = Cursors.WaitCursor
        mnuStart.Enabled = False
        mnuStop.Enabled = False
        mnuAbort.Enabled = False

        '  Clear the session status on the main form
        objMain.lblAdvice.Text = ""
        objMain.lblStatus.Text = "No active session..."
    End Sub

    Private Sub Pactor_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        '  Added this line to insure that the call setting the label's text in OnCheckTNCLinkRate() does not throw an error when
        '        the thread that polls the TNC is not the Main thread.  The call is depricated in the .NET framwork 2.0 
        CheckForIllegalCrossThreadCalls = False


        blnActive = True

        mnuStart.Enabled = False
        mnuStop.Enabled = False
        mnuAbort.Enabled = False

        ' The window position is applied before any setting is read from the INI file.
        Me.Top = intSessionTop
        Me.Left = intSessionLeft
        Me.Width = intSessionWidth
        Me.Height = intSessionHeight
        txtRemoteCallsign.Text = objINIFile.GetString("Pactor SELSALOR", "Remote Callsign", "")
        txtCenterFrequency.Text = objINIFile.GetString("Pactor SELSALOR", "Center Frequency", "0.000")

        '  Moved from TNC controller to here.  No need to read the ini file every poll cycle.
        strPactorTNCType = objINIFile.GetString("Pactor TNC", "Type", "")
        strPactorSerialPort = objINIFile.GetString("Pactor TNC", "Port", "")
        intPactorFSKLevel = objINIFile.GetInteger("Pactor TNC", "FSKA", 150)
        intPactorPSKLevel = objINIFile.GetInteger("Pactor TNC", "PSKA", 150)
        intPactorSerialBaud = objINIFile.GetInteger("Pactor TNC", "Baud", 57600)
        blnPactorFECId = objINIFile.GetBoolean("Pactor TNC", "FEC ID", False)

    End Sub

    Private Sub txtCenterFrequency_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCenterFrequency.Leave
        ' Non-numeric input becomes 0.000, which is below range and so clears the dial box.
        If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"
        txtCenterFrequency.Text = Format(CDbl(txtCenterFrequency.Text), "0.000")
    End Sub

    Private Sub txtCenterFrequency_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCenterFrequency.TextChanged
        Dim strFrequency As String = txtCenterFrequency.Text.Trim
        If strFrequency = "" Then txtDialFrequency.Clear()
        If KHzToHz(strFrequency) < 1800000 Then
            txtDialFrequency.Clear()
        ElseIf KHzToHz(strFrequency) >= 1800000 And KHzToHz(strFrequency) < 450000000 Then
            ' Dial is the center minus 1.5 kHz. For example, a center of 14109.000 gives a dial of
            ' 14107.500. Below 1800000 Hz the dial box is cleared. At 450000000 Hz or above it is
            ' left as it was and the radio is not retuned.
            txtDialFrequency.Text = Format(KHzToHz(strFrequency) / 1000 - 1.5, "0.000")   'HERE'S where we take into account the Pactor dialing offset...SOLRITRA uses center of the two tones.
            If Not objRadio Is Nothing Then objRadio.SetFrequency(KHzToHz(strFrequency))
        End If

    End Sub

    Private Sub txtDialFrequency_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtDialFrequency.Click
        '  Move for editing
        txtCenterFrequency.Focus()
    End Sub

    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick

        '  Update the status counter 
        Static intLastActivity As Integer
        ' The label is refreshed only when the total of in and out bytes changes.
        If intLastActivity <> intBytesIn + intBytesOut Then
            intLastActivity = intBytesIn + intBytesOut
            lblProgress.Text = "In: " & intBytesIn.ToString & "  Out: " & intBytesOut.ToString
        End If

        '  If allowed, hand the current status to the TNC controller
        If Not objTNC Is Nothing Then

            '  If we find that an invalid level has been chosen, don't call the SOLRITRA.  Close this form with a warning.
            If Not objTNC.IsValidTNCVersion Then
                ' Stop the timer before the modal message box. The box still pumps messages, so
                ' later ticks would otherwise re-enter this check and stack more boxes.
                tmrPoll.Stop()
                MsgBox("The SCS PTC-II controller must have a firmware version of 4.0 or later...", MsgBoxStyle.Information)
                Me.Close()
                Exit Sub
            End If

            ' Static and starting at 0, so a zero offset at start leaves the tune label empty.
            Static intLastOffset As Integer     'used to monitor when to update the offset indicator
            Dim intOffset As Integer
            '  Update the dial offset display on changes
            intOffset = objTNC.TNCLinkOffset
            If intLastOffset <> intOffset Then
                intLastOffset = intOffset
                If intOffset > 0 Then
                    lblTune.Text = "Tune: +" & objTNC.TNCLinkOffset.ToString
                ElseIf intOffset < 0 Then
                    lblTune.Text = "Tune: " & objTNC.TNCLinkOffset.ToString
                Else
                    lblTune.Text = ""
                End If
            End If

            '  Allow the TNC to update all of its status values and pass along received data
            objTNC.Poll()

            Static enmLastReadyState As ReadyState
            If enmLastReadyState <> objTNC.ReadyState Then
                enmLastReadyState = objTNC.ReadyState
            End If

            '  Update the display on changes to free and busy 
            ' LastBusyState starts as Unknown (0), so an initial Unknown status changes
            ' nothing and the designer text "Channel Free" stays until the state first becomes
            ' Busy or Free.
            Static LastBusyState As BusyState
            If lblDirection.Text = "Disconnected" Then
                If LastBusyState <> enmBusyState Then
                    LastBusyState = enmBusyState
                    Select Case enmBusyState
                        Case BusyState.Unknown
                            lblFree.Text = ""
                            lblBusy.Text = ""
                        Case BusyState.Busy
                            lblFree.Text = ""
                            lblBusy.Text = "Channel Busy"
                        Case BusyState.Free
                            lblFree.Text = "Channel Free"
                            lblBusy.Text = ""
                    End Select
                End If
            Else
                '  The link rate display replaces the busy and free labels, so refresh them after the link ends
                LastBusyState = CType(-1, BusyState)
            End If

            '  Any data received from the SOLRITRA can be found here in the TNC controller
            While objTNC.DataReceived.Count > 0
                dttActivity = Now
                Dim byt() As Byte = objTNC.DataReceived.Dequeue   'Get one block
                intBytesIn = intBytesIn + byt.Count
                objB2Protocol.B2DataReceived(byt)
            End While

            '  Any data sent to the SOLRITRA can be echoed here in the TNC controller
            While objTNC.DataEchoedAsSent.Count > 0
                ' This StringBuilder is Static, so a partial line carries over between blocks and
                ' ticks until a carriage return (13) ends it. Other control bytes are dropped.
                ' While echo is suppressed, bytes are still counted in intBytesOut but never
                ' logged.
                Static objLine As New StringBuilder
                dttActivity = Now
                Dim byt() As Byte = objTNC.DataEchoedAsSent.Dequeue      'Get one block
                intBytesOut = intBytesOut + byt.Length

                '  Break the bytes into lines and record in the PTC trace
                For Each b In byt
                    If Not blnSuppressEcho Then 'Do not pass MARS Gateway command protocol bytes to the user textbox
                        If b >= 32 Then
                            objLine.Append(Chr(b))
                        ElseIf b = 13 Then
                            Log("   " & objLine.ToString & vbCr)
                            objLine.Length = 0
                        End If
                    End If
                Next b
            End While

        End If

        ' The connect and disconnect flags are set in TNC event handlers and acted on here, in the
        ' timer tick.
        If blnNewConnection Then
            blnNewConnection = False

            '  Disable conflicting menu items
            mnuSetup.Enabled = False
            mnuChannelSelection.Enabled = False

            mnuStart.Enabled = False

            mnuStop.Enabled = True

            mnuAbort.Enabled = True

            Log("*** Pactor Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)

        End If

        '  Re-enable the setup menu
        If blnNewDisconnection Then
            blnNewDisconnection = False

            '  Re-enable the menu items for a new call
            mnuSetup.Enabled = True
            mnuChannelSelection.Enabled = True

            mnuStart.Enabled = True

            mnuStop.Enabled = False

            mnuAbort.Enabled = False

            Log("*** Disconnected" & vbCr)

        End If

        If blnConnected Then
            '  If there has been no activity for 90 seconds, end the call
            If dttActivity.AddSeconds(90) < Now Then
                If Not objTNC Is Nothing Then
                    objTNC.DataToSend(vbCr & "*** Activity timeout - disconnecting" & vbCr)
                    objTNC.Disconnect()
                    dttActivity = Now
                End If
            End If
        End If

        If blnCloseSession Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Abort restarts the whole session rather than disconnecting.
    ''' </summary>
    Private Sub AbortToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbort.Click
        RestartSession()
    End Sub

End Class

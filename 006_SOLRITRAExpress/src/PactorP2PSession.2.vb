Option Compare Text

Imports System.Text

''' <summary>
''' A peer-to-peer Pactor session window. Menus and fields drive the TNC and radio, TNC events set
''' flags, and tmrPoll_Tick polls the TNC, moves data to B2Protocol and updates the display.
''' </summary>
Public Class PactorP2PSession
    Inherits System.Windows.Forms.Form
    Implements Session      'Implements routines called from outside to set frequency, center freq and remote callsign fields

    '/// This is the Pactor modem in peer-to-peer mode ///
    Private blnActive As Boolean                        'True when this session is the active object
    ''' <summary>
    ''' Starts True so changes to the AES combo during initialization are ignored until SetAES
    ''' clears it.
    ''' </summary>
    Private blnIgnoreAESchange As Boolean = True        'Set True while initializing
    Private blnFormClosing As Boolean = False           'Set True while the form is in its closing handler
    Private blnConnected As Boolean                     'True while connected to a CMS server
    Private blnCloseSession As Boolean                  'Set True to get this session to stop by returnting E1 to Protocol
    Private blnEnableMenu As Boolean                    'Causes any enabled menu items during a transfer to be re-enabled
    Private blnListening As Boolean = True              'True while the P2P session is listen/calling idle
    Private blnNewConnection As Boolean                 'True on initial connection during which we log the connection
    Private blnNewDisconnection As Boolean              'True on initial disconnection during which we log the disconnection
    Private blnSuppressEcho As Boolean                  'True when binary transfer is underway
    Private blnSwitchSessionType As Boolean             'Used by frmMain when the user wants to change automated protocols
    Private blnFavoritesInitialized As Boolean = False  'True once favorites have been set up
    Private blnEncryptedConnection As Boolean = False   'Holds connection encryption indication 
    Private blnDialFreqChanging As Boolean = False      'Inhibits change of center freq on change of dial freq

    Private dttActivity As System.DateTime             'Set to NOW when we detect bytes sent or received.  Timeout returns E1

    ''' <summary>
    ''' Written by OnCheckTNCLinkStatus and read by tmrPoll_Tick, which redraws the labels only when
    ''' this value changes.
    ''' </summary>
    Private enmBusyState As BusyState                   'Controls setting of Free and Busy states-- the TNC turns off the
    Public Enum BusyState                               '  free status when reporting channel busy
        Unknown
        Busy
        Free
    End Enum

    Private intBytesIn As Integer                       'Byte counts used for display
    Private intBytesOut As Integer
    ''' <summary>
    ''' The last Pactor level reported while connected, kept for the session report.
    ''' </summary>
    Private intLastLinkLevel As Integer = 0

    '/// Modem objects
    Private WithEvents objB2Protocol As B2Protocol
    Private WithEvents objRadio As Radio
    Friend WithEvents objTNC As IPactorTNC

    '/// Internal user interface objects
    Private strRemoteCallsign As String

    '/// This group of variables is used for interacting with the progress indicator.
    Public Event UpdateProgress()
    ''' <summary>
    ''' Progress-bar state: the byte counts reported by the TNC, and the counts captured when the
    ''' current message began.
    ''' </summary>
    Private enmMsgTransferState As MsgTransferState
    Private intMsgTransmitBytesStart As Integer
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytesStart As Integer
    Private intMsgReceiveBytes As Integer
    Private blnBinaryTransfer As Boolean          '/// ??? Maybe a comment would help here.  Another variable is defined in B2Protocol

    '/// Public routines called from outside
    Public Function Active() As Boolean Implements Session.Active
        Return blnActive
    End Function

    Public Sub CenterFrequency(ByVal strCenterFrequency As String) Implements Session.CenterFrequency
        txtCenterFrequency.Text = strCenterFrequency
    End Sub

    '/// Routine called when we receive a layer-2 disconnect
    Public Sub CloseSession() Implements Session.CloseSession
        ' Goes through Pactor_FormClosing, so nothing closes while the Stop menu is enabled.
        Me.Close()
    End Sub

    '/// Routine called by either another form or the log manager to see if a connection is underway
    Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
        ' The Stop menu is enabled exactly while SetStart(False) is in effect. This makes it the
        ' "connection in progress" flag used here and in Pactor_FormClosing.
        Return mnuStop.Enabled
    End Function

    '/// Routine called by the log manager to provide a reference for opening the Radio Detail dialog
    Public Overloads Function Radio() As Radio Implements Session.Radio        'Returns the radio object for this session
        Return objRadio
    End Function

    Public Sub RemoteCallsign(ByVal strRemoteCallsign As String) Implements Session.RemoteCallsign
        txtRemoteCallsign.Text = strRemoteCallsign
        ' Bearing and range follow whatever callsign is set from outside.
        txtBearing.Text = LookupChannelBearing(strRemoteCallsign)
        txtRange.Text = LookupChannelDistance(strRemoteCallsign)
    End Sub

    Public Sub ShowSession() Implements Session.ShowSession
        DialogForeground(Me)
    End Sub

    Public Function StartAutoSend() As Boolean Implements Session.StartAutoSend
        ' Returns whether Start was clicked. It is False while a link is already in progress.
        If mnuStart.Enabled Then
            mnuStart.PerformClick()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub StartAutomaticConnection(ByVal strCallsign As String, ByVal intFrequency As Integer, Optional ByVal strMode As String = "", Optional ByVal strRelayOne As String = "", Optional ByVal strRelayTwo As String = "") Implements Session.StartAutomaticConnection
    End Sub

    Public Function TNCCommandToSend(ByVal strCommand As String) As Boolean Implements Session.TNCCommandToSend
    End Function

    Private Sub InitProgressBar()
        intMsgTransmitBytes = 0
        intMsgTransmitBytesStart = 0
        intMsgReceiveBytes = 0
        intMsgReceiveBytesStart = 0
        pbTransfer.Value = 0
        blnBinaryTransfer = False
        enmMsgTransferState = MsgTransferState.Idle
    End Sub

    '/// Event handler to control the progress indicator
    Private Sub OnProgressUpdate() Handles Me.UpdateProgress
        ' The bar shows bytes moved since the current message began, capped at Maximum. For
        ' example, with Maximum 5000, start 1200 and count 7000, the difference is 5800, so the
        ' bar shows 5000. A count at or below the start shows 0.
        If enmMsgTransferState = MsgTransferState.Receiving Then
            If intMsgReceiveBytesStart < intMsgReceiveBytes Then
                If pbTransfer.Maximum >= intMsgReceiveBytes - intMsgReceiveBytesStart Then
                    pbTransfer.Value = intMsgReceiveBytes - intMsgReceiveBytesStart
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0
            End If
        Else
            If intMsgTransmitBytesStart < intMsgTransmitBytes Then
                If pbTransfer.Maximum >= intMsgTransmitBytes - intMsgTransmitBytesStart Then
                    pbTransfer.Value = intMsgTransmitBytes - intMsgTransmitBytesStart
                Else
                    pbTransfer.Value = pbTransfer.Maximum
                End If
            Else
                pbTransfer.Value = 0
            End If
        End If
    End Sub

    '/// Event handler to control the progress indicator.  objB2Protocol receives an event indicating the type and size of message starting
    Private Sub OnB2MsgTransfer(ByVal intSize As Integer, ByVal enmXfer As MsgTransferState) Handles objB2Protocol.B2MsgTransfer

        pbTransfer.Value = 0
        ' A size of zero or less keeps the previous Maximum.
        If intSize > 0 Then pbTransfer.Maximum = intSize

        '/// Set the starting point of byte counting for the progress bar. 
        '/// Make the progress bar go right-to-left when receiving.
        enmMsgTransferState = enmXfer
        ' The current running count becomes the zero point for this message. A receive fills the
        ' bar right to left, a send fills it left to right.
        If enmXfer = MsgTransferState.Receiving Then
            intMsgReceiveBytesStart = intMsgReceiveBytes
            pbTransfer.RightToLeft = RightToLeft.Yes
            pbTransfer.RightToLeftLayout = True
        Else
            intMsgTransmitBytesStart = intMsgTransmitBytes
            pbTransfer.RightToLeft = RightToLeft.Inherit
            pbTransfer.RightToLeftLayout = False
        End If
    End Sub

    '/// Event handler
    Private Sub OnB2TransferBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnBinaryTransfer = blnValue
    End Sub

    Private Sub OnTNCBytesSent(ByVal intBytes As Integer) Handles objTNC.TNCBytesSent
        If enmMsgTransferState = MsgTransferState.Sending And blnBinaryTransfer Then
            ' The count is stored as given, not added. Progress is measured against the start
            ' value captured in OnB2MsgTransfer, so the count is treated as a running total.
            intMsgTransmitBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    Private Sub OnTNCBytesReceived(ByVal intBytes As Integer) Handles objTNC.TNCBytesReceived
        If enmMsgTransferState = MsgTransferState.Receiving And blnBinaryTransfer Then
            ' Same rule as on the send side: the running total replaces the previous value, and
            ' the progress shown is this value minus intMsgReceiveBytesStart.
            intMsgReceiveBytes = intBytes
            RaiseEvent UpdateProgress()
        End If
    End Sub

    Private Sub AddStationToP2PFile()

        '/// Add an entry to the P2P file if the current call and frequency are not on it
        Dim strCallsign As String = txtRemoteCallsign.Text.Trim.ToUpper

        If IsValidCallsign(strCallsign) Then

            If IsNumeric(txtCenterFrequency.Text) Then
                Dim dblFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text, "PactorP2P 1")
                ' Nothing below 1800 kHz is stored.
                If dblFrequency >= 1800 Then
                    Dim strStationsP2P As String
                    If My.Computer.FileSystem.FileExists(strDataDirectory & "Pactor Peer Stations.dat") Then
                        strStationsP2P = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Pactor Peer Stations.dat")
                    Else
                        strStationsP2P = ""
                    End If

                    ' A line is "CALLSIGN|kHz" with three decimals, for example "W1AW|14101.500"
                    ' followed by CRLF. An exact match of the whole line is skipped as a
                    ' duplicate.
                    Dim strThisLine As String = strCallsign & "|" & ConvertDoubleToString(dblFrequency, "0.000") & vbCrLf
                    If (vbCrLf & strStationsP2P).IndexOf(vbCrLf & strThisLine) = -1 Then
                        strStationsP2P &= strThisLine
                        Try
                            ' The whole file is rewritten. A write failure is reported in a
                            ' message box and the connection still goes ahead.
                            My.Computer.FileSystem.WriteAllText(strDataDirectory & "Pactor Peer Stations.dat", strStationsP2P, False)
                        Catch
                            MsgBox("Unable to create Pactor Peer Stations.dat: " & Err.Description)
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Log(ByVal strEntry As String)
        ' Nothing-valued entries and anything logged while closing are dropped. Display and
        ' event-log errors are swallowed.
        If strEntry Is Nothing Or blnFormClosing Then Exit Sub
        Try
            ' CR alone does not break a line in a TextBox, so each CR is widened to CRLF.
            txtPactorSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
            EventsLog("PTC " & strEntry, True)
        Catch
        End Try
    End Sub

    '/// Handle the ABORT command
    Private Sub mnuAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbort.Click
        If blnFormClosing Then Exit Sub
        ' The menus return to idle before the TNC is aborted and the radio restored.
        SetStart(True)
        If objTNC IsNot Nothing AndAlso objTNC.ReadyState <> ReadyState.Failed Then objTNC.Abort()
        If objRadio IsNot Nothing Then objRadio.RestoreRadioState()    'Restore radio state to whatever it was when PACTOR started
        RestartSession(True)
    End Sub

    '/// Display the channel selection dialog
    Private Sub mnuChannelSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannelSelection.Click
        If blnFormClosing Then Exit Sub
        Dim objPacketChannelSelector As New P2PChannelSelector()
        objPacketChannelSelector.ShowDialog()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuFSKTransmitLevelTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFSKTransmitLevelTest.Click
        If blnFormClosing Then Exit Sub
        objTNC.TestTNC(False)
    End Sub

    Private Sub mnuPSKTransmitLevelTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPSKTransmitLevelTest.Click
        If blnFormClosing Then Exit Sub
        objTNC.TestTNC(True)
    End Sub

    Private Sub mnuRadioSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRadioSetup.Click
        If blnFormClosing Then Exit Sub
        If objRadio Is Nothing Then Exit Sub
        ' The session restarts only when the radio dialog reports a change.
        If objRadio.Edit(strPactorTNCType) Then RestartSession(True)
    End Sub

    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click

        If blnFormClosing Then Exit Sub

        ' The time is recorded on every Start click, before any validation.
        objINIFile.WriteString("Pactor TNC", "Last Session", FormatNetTime())

        '/// Confirm that the TNC is healthy before attempting to connect
        If objTNC.ReadyState <> ReadyState.Failed Then
            If objTNC IsNot Nothing Then
                txtPactorSession.Text = "*** Calling " & txtRemoteCallsign.Text.Trim & vbCrLf
                SetStart(False)
            Else
                SetStart(True)
                Exit Sub
            End If

            '/// Check if the remote callsign is missing
            If Not IsValidCallsign(txtRemoteCallsign.Text) Then
                MsgBox("A valid callsign is required.", MsgBoxStyle.Information)
                txtRemoteCallsign.Focus()
                SetStart(True)
                Exit Sub
            End If

            If blnRememberFrequency Then

                '/// Check radio frequency 
                If KHzToHz(txtDialFrequency.Text) < 1800000 Or KHzToHz(txtDialFrequency.Text) > 450000000 Then
                    MsgBox("Frequency out of range!  Enter center frequency in KHz", MsgBoxStyle.Information, "Frequency out of Range")
                    SetStart(True)
                    Exit Sub
                End If

                ' This value comes from the center-frequency field in kHz, whatever the name says.
                ' It is the value both legality checks use.
                Dim dblDialFrequency As Double = ConvertStringToDouble(txtCenterFrequency.Text.Trim, "PactorP2P 2")
                Dim intBandwidth As Integer = 500
                ' Bandwidth in Hz passed to the legality check: 2400 for Pactor levels 3 and 4,
                ' otherwise 500.
                If strMaxPactorLevel = "3" Or strMaxPactorLevel = "4" Then intBandwidth = 2400
                If IsUSham(strMyCallsign) Then      'Check to make sure that FCC rules are being followed
                    Dim strAdvisory As String = CheckLegalUSFrequency(dblDialFrequency, intBandwidth, True)
                    If strAdvisory <> "" Then
                        ' AES is turned off before the encryption check below, so on this path
                        ' that check never runs.
                        blnPactorAES = False
                        Dim res As DialogResult = MessageBox.Show(strAdvisory, "Invalid frequency", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                        If res <> Windows.Forms.DialogResult.Yes Then       'Shut down session
                            Log("*** Connection cancelled" & vbCr)
                            SetStart(True)
                            Exit Sub
                        End If
                    End If
                End If

                ' Encryption is refused when CheckLegalUSFrequency returns no advisory for this
                ' frequency and bandwidth. A connection goes ahead with AES only when the check
                ' returns some advisory text.
                If blnPactorAES Then
                    Dim strAdvisory As String = CheckLegalUSFrequency(dblDialFrequency, intBandwidth, True)
                    If strAdvisory = "" Then
                        Dim res As DialogResult = MessageBox.Show("AES encryption not legal on this frequency", "Invalid use of AES encryption", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Log("*** Connection cancelled due to illegal encryption" & vbCr)
                        SetStart(True)
                        Exit Sub
                    End If
                End If
            End If


            '/// Validations passed.  If the channel is busy, alert the operator.
            If lblBusy.Text.IndexOf("Busy") > -1 Then
                Dim objBusyChannel As New BusyChannel
                Dim res As DialogResult = objBusyChannel.ShowDialog(Me)
                If res = Windows.Forms.DialogResult.Cancel Then             'Shut down session
                    txtPactorSession.Text = "*** Connection cancelled."
                    SetStart(True)
                    Exit Sub
                End If
            End If

            ' Order matters. The protocol is reset and pointed at the new channel, and then the
            ' TNC queues are emptied just before Connect. This keeps bytes left over from an
            ' earlier link from reaching the new session.
            objB2Protocol.ResetSession()
            objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            objB2Protocol.SetCurrentDownloadServer("Peer-to-peer:" & txtRemoteCallsign.Text.Trim())

            ' Cleared before Connect. When OnConnected fires, blnListening tells B2Protocol and
            ' the connection log whether we placed the call ("to") or answered it ("from").
            blnListening = False
            blnEncryptedConnection = False      'Pending valid indication from TNC
            Call AddStationToP2PFile()
            objTNC.DataReceived().Clear()
            objTNC.DataEchoedAsSent().Clear()
            objTNC.ClearOutboundBuffers()
            objTNC.Connect(txtRemoteCallsign.Text.Trim)
        End If
    End Sub

    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click
        If blnFormClosing Then Exit Sub
        If objTNC.ReadyState <> ReadyState.Failed Then
            mnuStop.Enabled = False
            If objTNC IsNot Nothing Then
                objTNC.ClearOutboundBuffers()
                ' The TNC gets a Break, then a one-second pause on the UI thread, then the
                ' disconnect. The window does not respond during that pause.
                objTNC.Break()
                System.Threading.Thread.Sleep(1000)
                objTNC.Disconnect(False)
            End If
            mnuStop.Enabled = True
        Else
            SetStart(True)
        End If

        blnEncryptedConnection = False      'Clear annoucement when connection ends
    End Sub

    Private Sub mnuTNCSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTNCSetup.Click
        If blnFormClosing Then Exit Sub
        ' TNC setup is refused while a link is up, because it ends with a session restart.
        If Not mnuStop.Enabled Then
            Dim objPactorSetup As New PactorSetup("P2P")
            objPactorSetup.ShowDialog()
            RestartSession(True)
        Else
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
        End If
    End Sub

    '/// Callbacks for objB2Protocol
    Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
        objTNC.Disconnect(False)
        objTNC.Disconnect(False)
        ' The queues are emptied so tmrPoll_Tick does not feed leftover bytes to B2Protocol after
        ' the abort.
        objTNC.DataReceived().Clear()                  'Flush received data
        objTNC.DataEchoedAsSent().Clear()             'Flush Sent message
    End Sub

    Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
        '/// Send data to the TNC and implicitly to the server
        objTNC.DataToSend(bytData)
    End Sub

    Private Sub B2TextInput(ByVal strText As String) Handles objB2Protocol.B2TextInput
        ' Text from the protocol is turned into bytes and sent back through its own receive path.
        objB2Protocol.B2DataReceived(GetBytes(strText))
    End Sub

    Private Sub OnB2Disconnect(ByVal Delay As Integer, ByVal Break As Boolean, Optional blnHardDisconnect As Boolean = False) Handles objB2Protocol.B2Disconnect
        objTNC.Disconnect(False)
    End Sub

    Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
    End Sub

    Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log
        Log(strText)
    End Sub

    ''' <summary>
    ''' This handles the same B2TransferBinary event as OnB2TransferBinary. A single event therefore
    ''' switches both the progress tracking and the echo suppression.
    ''' </summary>
    Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
        blnSuppressEcho = blnValue
    End Sub

    '/// Callbacks for objTNC
    Private Sub OnCheckTNCLinkDirection() Handles objTNC.CheckTNCLinkDirection
        lblDirection.Text = objTNC.TNCLinkDirection.ToString
        ' Raises the flag that tmrPoll_Tick uses to log and report the disconnection on its next
        ' tick.
        If lblDirection.Text.IndexOf("Disconnected") > -1 Then
            blnNewDisconnection = True
        End If
    End Sub
    Private Sub OnCheckTNCLinkOffset() Handles objTNC.CheckTNCLinkOffset
        ' unused
    End Sub

    Private Sub OnCheckTNCLinkLevel() Handles objTNC.CheckTNCLinkLevel
        ' lblDirection.Text doubles as the link state. Several handlers compare it with the
        ' literal "Disconnected", so that enum name must keep matching this text.
        If lblDirection.Text <> "Disconnected" Then
            lblFree.ForeColor = DefaultForeColor
            lblFree.Text = "P" & objTNC.TNCLinkLevel.ToString
            intLastLinkLevel = objTNC.TNCLinkLevel
        End If
    End Sub

    Private Sub OnCheckTNCLinkRate() Handles objTNC.CheckTNCLinkRate
        If lblDirection.Text <> "Disconnected" Then
            Try
                lblBusy.ForeColor = DefaultForeColor
                lblBusy.Text = objTNC.TNCLinkRate.ToString & "bps"
            Catch
            End Try
        End If
    End Sub
    Private Sub OnCheckTNCLinkState() Handles objTNC.CheckTNCLinkState
        If objTNC.TNCLinkState = LinkState.Undefined Then
            lblState.Text = ""
        Else
            lblState.Text = objTNC.TNCLinkState.ToString
        End If
    End Sub
    ''' <summary>
    ''' The three standby states clear the status text and set the busy state. Any other status is
    ''' shown as text and leaves the busy state unchanged.
    ''' </summary>
    Private Sub OnCheckTNCLinkStatus() Handles objTNC.CheckTNCLinkStatus
        If objTNC.TNCLinkStatus = LinkStatus.Undefined Then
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
            lblStatus.Text = objTNC.TNCLinkStatus.ToString
        End If
    End Sub
    ''' <summary>
    ''' Only resets counters and sets flags. The UI changes are made by tmrPoll_Tick.
    ''' </summary>
    Private Sub OnConnected(ByVal strRemoteCallsign As String) Handles objTNC.OnConnected
        EventsLog("", True)
        InitProgressBar()

        dttActivity = Now             'Activity timeout starts now
        intBytesIn = 0
        intBytesOut = 0

        '/// For use in connection logging. blnConnected stays True until objTNC.CheckTNCLinkDirection has detected disconnect
        '/// and posted Disconnected to the status bar
        Me.strRemoteCallsign = strRemoteCallsign
        blnConnected = True
        blnNewConnection = True
        blnSuppressEcho = False      'Stop binary transfer suppression if the connection drops

        objTNC.Break()       'Some PACTOR 4 links start off in IRS mode.  This prevents that.
        objB2Protocol.B2OnConnected(strRemoteCallsign, blnListening)
    End Sub
    Private Sub OnDisconnected() Handles objTNC.OnDisconnected
        blnConnected = False
        blnSuppressEcho = False     'Stop binary transfer suppression if the connection drops
        blnEncryptedConnection = False
        objB2Protocol.B2OnDisconnected()

        pbTransfer.Value = 0

        blnRefreshRequest = True
    End Sub
    ''' <summary>
    ''' The warning appears only when AES was requested and the link came up without it.
    ''' </summary>
    Private Sub OnEncrypted(ByVal blnIsEncrypted As Boolean) Handles objTNC.OnEncrypted
        blnEncryptedConnection = blnIsEncrypted
        If strRemoteCallsign <> "" Then
            If blnIsEncrypted Then
                Log("*** Connection to " & strRemoteCallsign & " is AES encrypted" & vbCr)
            ElseIf blnPactorAES Then
                Log("*** Warning: Connection to " & strRemoteCallsign & " isn't encrypted" & vbCr)
            End If
        Else
            If blnIsEncrypted Then
                Log("*** Connection is AES encrypted" & vbCr)
            ElseIf blnPactorAES Then
                Log("*** Warning: Connection isn't encrypted" & vbCr)
            End If
        End If

    End Sub

    Private Sub OnForceIRR() Handles objB2Protocol.B2ForceIRR
        ' Blocks the UI thread for one second before turning the link over.
        System.Threading.Thread.Sleep(1000)
        objTNC.Over()
    End Sub

    '/// Event handler for sending radio commands.
    Private Sub OnRadioCommand(ByVal bytCommand() As Byte) Handles objRadio.RadioCommand
        objTNC.SendRadioCommand(bytCommand)
    End Sub

    '/// Callbacks to interact with the TNC-specific object in this session
    Private Sub OnTNCReadyState() Handles objTNC.TNCReadyState
        If objTNC.ReadyState = ReadyState.Failed Then
            txtPactorSession.AppendText("WARNING: There is a problem with the Pactor TNC or serial port or network connection" & vbCrLf)
            txtPactorSession.AppendText(objTNC.ErrorDescription & vbCrLf)
            lblDirection.Text = "Initialization Failed"
            SetStart(True)
        ElseIf objTNC.ReadyState = ReadyState.ReadyHost Or objTNC.ReadyState = ReadyState.ReadyCommand Then
            lblDirection.Text = "Disconnected"
            SetStart(True)
        End If
    End Sub
    Private Sub Pactor_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    End Sub

    Private Sub Pactor_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If objRadio IsNot Nothing Then objRadio.CloseRadio()
        If objTNC IsNot Nothing Then objTNC.Close()
        Try
            ' Set again here so Log and other handlers ignore any event that arrives after the TNC
            ' has been closed.
            blnFormClosing = True
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Remote Callsign", txtRemoteCallsign.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Center Frequency", txtCenterFrequency.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Bearing", txtBearing.Text.Trim)
            objINIFile.WriteString(CallsignAndQualifier(), "Pactor P2P Range", txtRange.Text.Trim)
            ' Position is saved only in the Normal state, so minimized or maximized bounds are
            ' never stored.
            If Me.WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Pactor P2P")
            blnActive = False

            ' A session-type switch reopens a session through the main menu instead of returning
            ' to the main window.
            If blnSwitchSessionType Then            'If calling myself to reopen it will set objMain.frmCurrentSession
                objMain.mnuStartSession.PerformClick()
            Else
                MainForeground()
            End If

        Catch
            Exceptions("PactorP2PSession.Pactor_FormClosed exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub Pactor_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is refused during a link. This also applies to CloseSession, the Exit menu and
        ' the X shortcut.
        If mnuStop.Enabled Then
            MsgBox("Not during an active link.", MsgBoxStyle.Exclamation)
            e.Cancel = True
            Exit Sub
        End If

        blnFormClosing = True
        Cursor = Cursors.WaitCursor
        objMain.lblAdvice.Text = ""
        objMain.lblStatus.Text = "No active session."
    End Sub

    Private Sub Pactor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckForIllegalCrossThreadCalls = False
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

        ShowRangeField()
        Call SetSessionWindow(Me, "Pactor P2P", 640, 400)
        SetTextFontAndColors(txtPactorSession, True)

        ' Each setting has a default that applies when the INI key is missing.
        strPactorAESkey = objINIFile.GetString("Pactor", "AES Firmware Key", "")
        strPactorTNCType = objINIFile.GetString("Pactor TNC", "Type", "")
        strPactorSerialPort = objINIFile.GetString("Pactor TNC", "Port", "")
        strPactorIPaddress = objINIFile.GetString("Pactor TNC", "IP Address", "")
        strPactorIPport = objINIFile.GetString("Pactor TNC", "IP Port", "3000")
        intPactorFSKLevel = objINIFile.GetInteger("Pactor TNC", "FSKA", 150)
        intPactorPSKLevel = objINIFile.GetInteger("Pactor TNC", "PSKA", 150)
        intPactorTxDelay = objINIFile.GetInteger("Pactor TNC", "TX Delay", 30)
        intPactorCsDelay = objINIFile.GetInteger("Pactor TNC", "CS Delay", 50)
        intPactorSerialBaud = objINIFile.GetInteger("Pactor TNC", "Baud", 57600)
        blnPactorBusy = objINIFile.GetBoolean("Pactor TNC", "Pactory Busy Detection", False)
        blnPactorLongpath = objINIFile.GetBoolean("Pactor TNC", "Pactor Longpath", False)
        blnPactorFecIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier(), "Pactor FEC ID", False)
        blnPactorAES = objINIFile.GetBoolean(CallsignAndQualifier(), "Pactor AES", False)

        '/// Pactor numeric tuners
        intPactorCallTries = objINIFile.GetInteger("Pactor TNC", "Pactor Call Tries", 35)
        intPactorRetries = objINIFile.GetInteger("Pactor TNC", "Pactor Retries", 35)

        ' Ham users never get AES here, whatever the INI file says.
        If HamUser() Then blnPactorAES = False   'Don't allow a HAM to toggle AES

        strMaxPactorLevel = objINIFile.GetString(CallsignAndQualifier(), "Max Pactor Level", "")    'Retrieve maximum allowed Pactor level

        '/// Modes carried over from an earlier version
        If strMaxPactorLevel = "" Then strMaxPactorLevel = objINIFile.GetString("Pactor TNC", "Max Level", "3")
        '/// End of temporary code to enable earlier version.

        If strMaxPactorLevel <> "1" And strMaxPactorLevel <> "2" And strMaxPactorLevel <> "3" And strMaxPactorLevel <> "4" Then strMaxPactorLevel = "3"

        '/// If the modem doesn't support Pactor 4, don't allow it via PACTOR mode
        If Not P4modem(strPactorTNCType) And strMaxPactorLevel = "4" Then strMaxPactorLevel = "3"

        '/// Set the polling interval to 80 ms for Pactor 4 to reduce idle time between exchanges by 20%
        If strMaxPactorLevel = "4" Then
            tmrPoll.Interval = 80
        Else
            tmrPoll.Interval = 100
        End If

        ' AES needs a modem that can run Pactor 4.
        If Not P4modem(strPactorTNCType) Then blnPactorAES = False

        If HamUser() Then
            blnPactorBusy = False
            blnPactorFecIdEnabled = False
            blnPactorAES = False
            SetAES()
            mnuAES.Enabled = False
        Else
            mnuAES.Enabled = True
            SetAES()
        End If

        ' The cleaned-up values are written back, so the INI file matches what this session
        ' actually uses.
        objINIFile.WriteString(CallsignAndQualifier(), "Max Pactor Level", strMaxPactorLevel)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor FEC ID", blnPactorFecIdEnabled)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor AES", blnPactorAES)

        tmrStartup.Enabled = True           'Actions below this point are done by the timer instead of the Load event
    End Sub

    Private Sub tmrStartup_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrStartup.Tick

        ' Static, so the startup block runs only once even if the timer fires again.
        Static blnFormOpening As Boolean

        ' Disabled first so this handler is a one-shot.
        tmrStartup.Enabled = False
        Dim strSection As String = ""

        ' Lets the newly loaded form paint before the slow TNC and radio setup begins.
        Application.DoEvents()

        Try
            '/// This block of code is only run once, the first time through Activated.
            If Not blnFormOpening Then
                blnFormOpening = True
                strSection = "First check of strPactorSerialPort and strPactorTNCType"
                If strPactorSerialPort Is Nothing Or strPactorTNCType Is Nothing Then Close() : Exit Sub

                Me.Text = " Pactor Peer-to-Peer Session"

                txtPactorSession.Clear()
                Log("*** Starting peer-to-peer Pactor session." & vbCr)

                Dim strPortStatus As String = "Port " & strPactorSerialPort & ", " & intPactorSerialBaud.ToString & " baud"
                If strPactorSerialPort = "(TCP/IP)" Then strPortStatus = "IP address " & strPactorIPaddress & ":" & strPactorIPport

                If blnPactorAES Then
                    Log("*** Initializing the " & strPactorTNCType & " TNC, " & " Pactor " & strMaxPactorLevel & ", " & strPortStatus & ", AES encryption enabled." & vbCr)
                Else
                    Log("*** Initializing the " & strPactorTNCType & " TNC, " & " Pactor " & strMaxPactorLevel & ", " & strPortStatus & vbCr)
                End If

                txtPactorSession.Refresh()
                Application.DoEvents()

                strSection = "Second check of strPactorSerialPort and strPactorTNCType"
                ' If the port or TNC type is still empty, the setup dialog is offered. OK restarts
                ' the session and leaves this pass.
                If strPactorSerialPort = "" Or strPactorTNCType = "" Then
                    Dim objPactorSetup As New PactorSetup("P2P")
                    If objPactorSetup.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        RestartSession(True)
                        Exit Sub
                    End If
                End If
                strSection = "Third check of strPactorSerialPort and strPactorTNCType"
                If strPactorSerialPort = "" Or strPactorTNCType = "" Then Close() : Exit Sub

                strSection = "Creating B2Protocol"
                objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.P2P, True)
                objB2Protocol.B2PeerToPeer = True

                '/// Set things up for the type of TNC selected
                If strPactorTNCType.StartsWith("PTC-") Then

                    '/// Set up SCS-specific commands and syntaxes
                    objTNC = New PactorSCS(True)

                    SetStart(True)
                Else
                    ' Leaves objTNC as Nothing. Start stays disabled because Load disabled it and
                    ' SetStart(True) is not reached.
                    MsgBox("Pactor TNC type not recognized.", MsgBoxStyle.Information)
                    Exit Sub
                End If

                '/// Check the length of the callsign 
                Dim intCallsignLength As Integer = strMyCallsign.Length
                ' Pactor modems accept at most 8 characters. Radio-only calls accept at most 7,
                ' checked below.
                If intCallsignLength > 8 Then
                    MessageBox.Show("Your callsign, " & strMyCallsign & ", is " & intCallsignLength.ToString & " characters long which exceeds the Pactor modem limit of 8 characters.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                If intCallsignLength = 8 And blnRadioOnlySession Then
                    MessageBox.Show("Your callsign, " & strMyCallsign & ", is " & intCallsignLength.ToString & " characters long which exceeds the limit of 7 characters for radio-only calls.", "Callsign too long", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If

                strSection = "Starting TNC"
                objTNC.NewStart()

                strSection = "Allocating radio object"
                Dim strRadioDescription As String = GetRadioDescription()
                If strRadioDescription <> "" Then
                    Log("*** Using " & strRadioDescription & vbCr)
                Else
                    Log("*** No radio has been selected." & vbCr)
                End If

                ' The radio is created with 1500, the same figure the dial/center conversion uses.
                If objRadio Is Nothing Then objRadio = New Radio(strPactorTNCType, 1500)

                strSection = "Setting up list of favorite channels"
                Call SetupFavoriteChannelList()

                strSection = "Setting screen field values"

                If blnRememberFrequency Then
                    txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Remote Callsign", "")
                    txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Center Frequency", "0.000")
                    txtBearing.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Bearing", "")
                    If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
                    txtRange.Text = objINIFile.GetString(CallsignAndQualifier(), "Pactor P2P Range", "")
                    If txtRange.Text = "" Then txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)

                    strSection = "Checking center frequency"

                    If txtCenterFrequency IsNot Nothing AndAlso txtCenterFrequency.Text IsNot Nothing Then
                        ' The radio is tuned only for a remembered center frequency above
                        ' 1,800,000 Hz.
                        If KHzToHz(txtCenterFrequency.Text) > 1800000 Then
                            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                            objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)
                            objRadio.USBMod = False
                        End If
                    End If
                End If

                strSection = "Finished"
                Log("*** Ready" & vbCr)
            End If
        Catch
            ' strSection names the step that was running when the exception was raised.
            Exceptions("PactorP2PSession.Activated] " & strSection & Err.Description, True)
        End Try

        Me.BringToFront()
    End Sub

    Private Sub SetStart(ByVal blnIdle As Boolean)

        ' Idle enables Start and the channel controls. Connecting or connected enables only Stop
        ' and Abort. blnListening is set True only on the idle side.
        If blnIdle Then
            mnuAbort.Enabled = False
            mnuStart.Enabled = True
            mnuStop.Enabled = False
            mnuChannelSelection.Enabled = True      'peer-to-peer
            lblFavoriteChannels.Enabled = True
            cmbFavoriteChannels.Enabled = True
            btnSelectFavorite.Enabled = True
            btnAddToFavorites.Enabled = True
            btnRemoveFromFavorites.Enabled = True
            blnListening = True
        Else
            mnuAbort.Enabled = True
            mnuStart.Enabled = False
            mnuStop.Enabled = True
            mnuChannelSelection.Enabled = False     'peer-to-peer
            lblFavoriteChannels.Enabled = False
            cmbFavoriteChannels.Enabled = False
            btnSelectFavorite.Enabled = False
            btnAddToFavorites.Enabled = False
            btnRemoveFromFavorites.Enabled = False
        End If

        ' ALE scanning runs only while idle.
        If Not objRadio Is Nothing Then objRadio.EnableALEscanning(blnIdle)

        pbTransfer.Value = 0    'Zero the progress bar
    End Sub

    Private Sub txtCenterFrequency_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtCenterFrequency.Leave
        ' Non-numeric input becomes 0.000. Rewriting the text runs the TextChanged handler again
        ' with the cleaned-up value.
        If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"
        txtCenterFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "PactorP2P 3"), "0.000")
    End Sub

    '/// This sub controls channel setting bookkeeping based on frequency
    Private Sub txtCenterFrequency_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtCenterFrequency.TextChanged

        If blnFormClosing Then Exit Sub
        If blnDialFreqChanging Then Exit Sub

        Dim strFieldFrequency As String = txtCenterFrequency.Text.Trim

        If strFieldFrequency = "" Then
            txtDialFrequency.Clear()        'If blank, clear operating frequency field
        End If

        '/// If too short, leave
        If KHzToHz(strFieldFrequency) < 1800000 Then
            txtDialFrequency.Clear()        'If frequency is too low, clear the operating field
            Exit Sub
        End If

        '/// We have a valid center frequency.  Compute and display the dial frequency
        If KHzToHz(strFieldFrequency) >= 1800000 And KHzToHz(strFieldFrequency) < 450000000 Then
            ' Dial is center minus the radio offset, in kHz. With an offset of 1500 Hz, center
            ' 14101.500 gives dial 14100.000.
            If objRadio IsNot Nothing Then txtDialFrequency.Text = Format((KHzToHz(strFieldFrequency) / 1000) - (objRadio.GetOffset / 1000), "0.000")

            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
            If objRadio IsNot Nothing Then objRadio.SetFrequency(KHzToHz(strFieldFrequency), "", True)
            ' The center-field path sets USBMod False and the dial-field path sets it True.
            If Not IsNothing(objRadio) Then objRadio.USBMod = False

        End If
    End Sub

    Private Sub txtDialFrequency_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtDialFrequency.Click
        If blnFormClosing Then Exit Sub

    End Sub

    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick

        Static enmLastBusyState As BusyState
        Static enmLastReadyState As ReadyState
        Static intLastChannelOffset As Integer
        Static intLastByteCount As Integer
        ' Starts at -1 so the first tick always draws the tune/unsent label, even when the count
        ' is 0.
        Static intLastUnsentCount As Integer = -1

        If Me Is Nothing Or Not blnActive Or blnFormClosing Then Exit Sub

        '/// Display any change in the number of bytes sent or received
        If intLastByteCount <> intBytesIn + intBytesOut Then
            intLastByteCount = intBytesIn + intBytesOut
            lblProgress.Text = "In: " & intBytesIn.ToString & "  Out: " & intBytesOut.ToString
        End If

        '/// Stuff that needs to be done only when we have a live TNC
        If objTNC IsNot Nothing Then

            '/// Confirm that we have a compatible TNC version
            If objTNC.IsValidTNCVersion() = False Then
                ' The timer is stopped before the message box. A modal box still pumps messages,
                ' and otherwise ticks would keep running behind it.
                tmrPoll.Stop()
                MsgBox("The SCS PTC-II controller must have a firmware version of 4.0 or later.", MsgBoxStyle.Information)
                Me.Close()
                Exit Sub
            End If

            '/// Get the tuning offset and display if it changes
            Dim intCurrentChannelOffset As Integer = objTNC.TNCLinkOffset
            ' For example, an offset of +12 with 340 unsent shows "Tune: +12  Unsent: 340". A
            ' negative offset carries its own minus sign, and zero shows only the unsent count.
            If (intLastChannelOffset <> intCurrentChannelOffset) Or (intPactorUnsentCount <> intLastUnsentCount) Then
                If intCurrentChannelOffset > 0 Then
                    lblTune.Text = "Tune: +" & objTNC.TNCLinkOffset.ToString & "  Unsent: " & intPactorUnsentCount.ToString
                ElseIf intCurrentChannelOffset < 0 Then
                    lblTune.Text = "Tune: " & objTNC.TNCLinkOffset.ToString & "  Unsent: " & intPactorUnsentCount.ToString
                Else
                    lblTune.Text = "Unsent: " & intPactorUnsentCount.ToString
                End If
                intLastChannelOffset = intCurrentChannelOffset
                intLastUnsentCount = intPactorUnsentCount
            End If

            objTNC.Poll()

            If enmLastReadyState <> objTNC.ReadyState Then
                enmLastReadyState = objTNC.ReadyState
            End If

            '/// Do this only when disconnected
            If lblDirection.Text = "Disconnected" AndAlso enmLastBusyState <> enmBusyState Then
                enmLastBusyState = enmBusyState

                Try
                    Select Case enmBusyState
                        Case BusyState.Unknown
                            lblFree.Text = ""
                            lblBusy.Text = ""
                            lblBusy.ForeColor = Drawing.Color.Red
                        Case BusyState.Busy
                            lblFree.Text = ""
                            lblBusy.Text = "Channel Busy"
                            lblBusy.ForeColor = Drawing.Color.Red
                        Case BusyState.Free
                            lblFree.Text = "Channel Free"
                            lblBusy.Text = ""
                    End Select
                Catch
                End Try
            End If

            '/// end of stuff to do only when we have a live TNC

            '/// Handle any data that come in
            While objTNC.DataReceived.Count > 0
                ' Any received data restarts the 240-second activity timeout below.
                dttActivity = Now           'Watch for disconnect requests to the server
                Dim bytData() As Byte = CType(objTNC.DataReceived.Dequeue(), Byte())

                '/// Update progress counter with the number of bytes just received.
                intBytesIn += bytData.Count
                objB2Protocol.B2DataReceived(bytData)
            End While

            '/// Handle text that was echoed as having been sent.  This is stuff that gets sent to the server.
            While objTNC.DataEchoedAsSent.Count > 0
                '/// Build the G7 prompt
                Static strLine As New StringBuilder()

                dttActivity = Now           'Watch for disconnect requests to the server
                Dim bytData() As Byte = CType(objTNC.DataEchoedAsSent.Dequeue(), Byte())

                '/// Update progress counter with the number of bytes just received.
                intBytesOut += bytData.Length

                For Each bytChar As Byte In bytData
                    ' Bytes echoed during a binary transfer are counted but not shown.
                    If blnSuppressEcho Then
                    Else
                        ' Printable bytes are collected. A CR writes the line indented by three
                        ' spaces. All other control bytes are dropped.
                        If bytChar >= 32 Then
                            strLine.Append(Chr(bytChar))
                        ElseIf bytChar = 13 Then
                            Log("   " & strLine.ToString & vbCr)
                            strLine.Length = 0
                        End If
                    End If
                Next bytChar
            End While
        End If

        '/// Reflect a new connection in the UI and initialize display
        If blnNewConnection Then

            ' The flag is cleared first so the connection is logged only once. OnConnected only
            ' sets flags, and all the UI work for a new connection happens here on the timer tick.
            blnNewConnection = False
            mnuChannelSelection.Enabled = False
            SetStart(False)

            ' The window is cleared before the connection line, so each session's text starts with
            ' its own header.
            txtPactorSession.Clear()
            objUsageStats.CountConnection()

            If objB2Protocol.B2PeerToPeer Then
                objUsageStats.CountConnectionP2P()
                If blnEncryptedConnection Then
                    If blnListening Then
                        Log("*** Peer-to-peer Pactor Encrypted Connection from " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    Else
                        Log("*** Peer-to-peer Pactor Encrypted Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    End If
                Else
                    If blnListening Then
                        Log("*** Peer-to-peer Pactor Connection from " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    Else
                        Log("*** Peer-to-peer Pactor Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                    End If
                End If
            Else
                objUsageStats.CountConnectionCMS()
                If blnEncryptedConnection Then
                    Log("*** Tortatra Pactor Encrypted Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                Else
                    Log("*** Tortatra Pactor Connection to " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & vbCr)
                End If
            End If

        End If

        If blnNewDisconnection Then

            blnNewDisconnection = False

            ' Checked before SetStart(True) below, because SetStart(True) always sets blnListening
            ' back to True. Only sessions that the remote station started are reported here.
            If blnListening Then  'Session log record for P2P session initiated by remote.
                '/// This goes to Public log
                ReportPactorP2PSession()
            End If

            ' Returns the menus to idle and re-enables ALE scanning through SetStart.
            SetStart(True)
            Log("*** Disconnected at " & TimeStampText(True) & vbCr) 'Local log record
        End If

        If blnConnected Then
            If Not objB2Protocol.EnableConnectionTimeout Then   'Timeout detection disabled: keep the activity time current
                dttActivity = Now
            End If

            '/// If there's been no activity for 4 minutes, disconnect
            If DateTime.Compare(dttActivity.AddSeconds(240), Now) < 0 AndAlso Not objTNC Is Nothing Then
                objTNC.DataToSend(vbCr & "*** Activity timeout - disconnecting" & vbCr)
                objTNC.Disconnect(False)
                dttActivity = Now
            End If
        End If

        '/// This needs to be last.
        If blnCloseSession Then Me.Close()
    End Sub

#Region "Channel Selection"
    '/// Routines having to do with channel selection
    Private Sub SetupFavoriteChannelList()
        '/// Select and display the last favorite channel in the dropdown list.
        '/// Its impacts are reflected in all the other channel fields.

        Dim arrFavoriteChannels As String() = GetFavoriteChannels("Pactor P2P Favorites.dat", False)

        For i As Integer = 0 To arrFavoriteChannels.Count - 1
            cmbFavoriteChannels.Items.Add(arrFavoriteChannels(i))
        Next i

        If arrFavoriteChannels.Count > 0 Then
            ' The first stored favorite is the one shown at startup.
            cmbFavoriteChannels.Text = arrFavoriteChannels(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If
    End Sub

    Private Sub cmbFavoriteChannels_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbFavoriteChannels.SelectedIndexChanged
        SelectFavoriteChannel()
    End Sub

    Private Sub btnSelectFavorite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelectFavorite.Click
        If blnFormClosing Then Exit Sub
        SelectFavoriteChannel()
    End Sub

    Private Sub btnAddToFavorites_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddToFavorites.Click
        If blnFormClosing Then Exit Sub
        '/// Add the selected frequency to favorites
        '/// Stuff we put in the channel entry
        Dim strRemoteCallsign As String = txtRemoteCallsign.Text
        Dim strCenterFrequency As String = txtCenterFrequency.Text

        If strRemoteCallsign = "" Or strCenterFrequency = "" Then Exit Sub

        Dim intBandwidth As Integer = 500
        ' Same bandwidth rule as in mnuStart_Click: 2400 Hz for levels 3 and 4, otherwise 500.
        If strMaxPactorLevel = "3" Or strMaxPactorLevel = "4" Then intBandwidth = 2400

        '/// Get the latest quality reading
        Dim intPathQuality As Integer = LookupChannelPathQuality(strRemoteCallsign, strCenterFrequency)

        Dim strEntry As String = FormatFavoriteChannel(strRemoteCallsign, strCenterFrequency, intBandwidth, intPathQuality, "", "")
        ' An entry already in the list is refused with a message.
        Dim blnDuplicate As Boolean = CheckFavoriteEntry(cmbFavoriteChannels, strEntry)

        If blnDuplicate = False Then
            Dim Result As MsgBoxResult = MessageBox.Show("Add " & StripPathQuality(strEntry) & " to favorites?", "Confirm adding favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If Result = MsgBoxResult.Ok Then    'Insert the entry if ok
                cmbFavoriteChannels.Items.Insert(0, strEntry)
                cmbFavoriteChannels.Text = strEntry
                Call StoreFavoriteChannelList()
            End If
        Else
            MessageBox.Show("You already have an entry for this channel in your favorites list")
        End If
    End Sub

    Private Sub btnRemoveFromFavorites_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemoveFromFavorites.Click
        If blnFormClosing Then Exit Sub
        If Not cmbFavoriteChannels.Items.Count > 0 Then Exit Sub
        '/// Remove the selected frequency from favorites
        '/// Stuff we put in the channel entry
        Dim strEntry As String = cmbFavoriteChannels.Text

        If strEntry = "" Then Exit Sub

        Dim Result As MsgBoxResult = MessageBox.Show("Remove " & StripPathQuality(strEntry) & " from favorites?", "Confirm removing favorite", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If Result = MsgBoxResult.Ok Then    'remove the entry if ok
            cmbFavoriteChannels.Items.Remove(cmbFavoriteChannels.SelectedItem)
            If cmbFavoriteChannels.Items.Count > 0 Then              'only set something into the field if one remains
                cmbFavoriteChannels.Text = cmbFavoriteChannels.Items(0).ToString
                Call SelectFavoriteChannel()                            'will skip if no remaining items in the list
            Else
                cmbFavoriteChannels.Text = ""
            End If
            Call StoreFavoriteChannelList()
        End If
    End Sub

    Private Sub StoreFavoriteChannelList()
        '/// Store favorite channel list to disk
        '/// Write the list of favorites to disk
        Call StoreFavorites(cmbFavoriteChannels, "Pactor P2P Favorites.dat")
    End Sub

    Private Sub SelectFavoriteChannel()
        '/// Change to the selected channel
        If Not cmbFavoriteChannels.Items.Count > 0 Then Exit Sub

        Dim strNewFave As String = cmbFavoriteChannels.Text
        Dim strCallsign As String
        Dim strFrequency As String
        ' Favorites fill the fields only when blnRememberFrequency is set.
        If strNewFave <> "" And blnRememberFrequency Then
            Dim strBand, strMode As String          'Data we don't need at this point
            Dim intBandwidth, intQuality As Integer  'Data we don't need at this point

            ParseFavoriteChannel(strNewFave, strCallsign, strFrequency, intBandwidth, intQuality, strBand, strMode)

            txtRemoteCallsign.Text = strCallsign
            ' Setting the center field also runs txtCenterFrequency_TextChanged, which tunes the
            ' radio as well.
            txtCenterFrequency.Text = strFrequency
            If objRadio IsNot Nothing Then txtDialFrequency.Text = Format(ConvertStringToDouble(txtCenterFrequency.Text, "PactorP2P 4") - (objRadio.GetOffset() / 1000), "0.000")
            txtBearing.Text = LookupChannelBearing(strCallsign)
            txtRange.Text = LookupChannelDistance(strCallsign)

            If KHzToHz(txtCenterFrequency.Text) > 0 Then        'If so, we have something to do
                If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(txtCenterFrequency.Text)
                If objRadio Is Nothing Then objRadio = New Radio(strPactorTNCType, 1500)
                objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text), "", True)
                objRadio.USBMod = False
            End If
        End If
    End Sub
#End Region

    Private Sub ReportPactorP2PSession()
        '/// Report the Pactor P2P session
        Dim strPactor As String = "Pactor" & intLastLinkLevel.ToString
        ' kHz to Hz: "14101.500" becomes 14,101,500.
        Dim intFrequency As Integer = CInt(ConvertStringToDouble(txtCenterFrequency.Text, "") * 1000)
        objLogP2PMessages.ReportP2PSession(strRemoteCallsign, objB2Protocol.RemoteSID, strPactor, intFrequency, objB2Protocol.LastCommand, _
            objB2Protocol.TotalMessagesReceived(), objB2Protocol.TotalMessagesSent(), _
            objB2Protocol.B2BytesSent, objB2Protocol.B2BytesReceived, objB2Protocol.SessionTime(), objB2Protocol.RemoteGridSquare(), "")
    End Sub

#Region "Distance and Bearing"

    Private Sub txtRemoteCallsign_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemoteCallsign.Leave
        '/// Determine bearing and distance to the location of a callsign 
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)
    End Sub

    Private Sub txtRemoteCallsign_OwnerChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemoteCallsign.OwnerChanged
        '/// Determine bearing and distance to the location of a callsign 
        txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        txtRange.Text = LookupChannelDistance(txtRemoteCallsign.Text)
    End Sub

#End Region

#Region "Keyboard Shortcuts"
    Private Sub PactorP2PSession_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtPactorSession_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPactorSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub CheckShortcut(ByVal chrIn As Char)
        ' Case-insensitive. Each key acts only while its menu item is enabled, except X, which
        ' always tries to close.
        Select Case Char.ToUpper(chrIn)
            Case "A"
                If mnuAbort.Enabled Then mnuAbort_Click(Nothing, Nothing) : Exit Sub
            Case "C"
                If mnuChannelSelection.Enabled Then mnuChannelSelection_Click(Nothing, Nothing) : Exit Sub
            Case "O"
                If mnuStop.Enabled Then mnuStop_Click(Nothing, Nothing) : Exit Sub
            Case "S"
                If mnuStart.Enabled Then mnuStart_Click(Nothing, Nothing) : Exit Sub
            Case "X"
                Me.Close() : Exit Sub
            Case Else
                Exit Sub
        End Select
    End Sub
#End Region

#Region "AES and ARQ Changes"

    Private Sub SetAES()
        ' Keeps the Text change below from running mnuAES_SelectedIndexChanged and restarting the
        ' session.
        blnIgnoreAESchange = True   'Prevents setting to current value again
        If blnPactorAES Then
            mnuAES.Text = "AES On"
        Else
            mnuAES.Text = "AES Off"
        End If
        blnIgnoreAESchange = False
    End Sub

    Private Sub mnuAES_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuAES.SelectedIndexChanged
        If blnIgnoreAESchange Then Exit Sub
        If blnFormClosing Then Exit Sub
        ' AES can change only while idle. During a link, the display is put back to the saved
        ' value.
        If mnuStop.Enabled = False Then        'Show dialog and restart session
            Dim blnAESchange As Boolean         'Will be set True if AES has been changed
            ' A ham user always resolves to AES off, whatever is selected.
            If (mnuAES.Text = "AES On") AndAlso (HamUser() = False) Then blnAESchange = True Else blnAESchange = False
            If blnAESchange <> blnPactorAES Then        'Only change it if different
                blnPactorAES = blnAESchange
                objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor AES", blnPactorAES)
                ' The new setting is saved before the restart so the restarted session reads it.
                RestartSession(True)
            End If
        Else
            SetAES()
            MsgBox("Not while a connection is in progress.", MsgBoxStyle.Information)
        End If
    End Sub

#End Region

    Private Sub txtDialFrequency_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtDialFrequency.TextChanged
        ' Only typing by the operator counts. When the center-frequency handler fills this field,
        ' the field is not focused, so the two handlers never call each other in a loop.
        If Not txtDialFrequency.Focused Then Exit Sub

        ' Set before the center field is written, so txtCenterFrequency_TextChanged returns at
        ' once. Without it, that handler would recompute the dial field from the center and
        ' overwrite what the operator is typing.
        blnDialFreqChanging = True
        Dim strDial As String = txtDialFrequency.Text.Trim
        ' Dial plus 1500 Hz gives the center. For example, dial "14100.000" becomes 14,100,000 +
        ' 1500 = 14,101,500 Hz, shown as "14101.500".
        Dim intCenterFreq As Integer = KHzToHz(strDial) + 1500

        Dim strCenterFrequency As String = Format(intCenterFreq / 1000, "0.000")
        txtCenterFrequency.Text = strCenterFrequency

        '/// If we have a valid center frequency, check that it and set the frequency.
        If intCenterFreq >= 1800000 And intCenterFreq < 450000000 Then

            '/// We can set only if we have a valid center frequency (the frequencies differ by 1500 Hz)
            '/// But don't set the radio if it's not present!
            If objB2Protocol IsNot Nothing Then objB2Protocol.SetFrequency(strCenterFrequency)
            If objRadio IsNot Nothing Then
                objRadio.SetFrequency(intCenterFreq, "", True)
                objRadio.USBMod = True
            End If
        End If
        blnDialFreqChanging = False
    End Sub

    Private Sub PactorP2PSession_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ShowRangeField()
    End Sub

    '/// Shows or hides the range/distance field depending on the width of the main menu strip
    Private Sub ShowRangeField()
        ' The range field is shown only when the channel strip is wider than 715 pixels. This is
        ' checked on load and on every resize.
        If mnuChannel.Width > 715 Then
            mnuRange.Visible = True
            txtRange.Visible = True
        Else
            mnuRange.Visible = False
            txtRange.Visible = False
        End If
    End Sub
End Class

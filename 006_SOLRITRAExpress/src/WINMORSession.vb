' Runs a WINMOR radio session window. It starts the WINMOR TNC.exe virtual TNC as a separate
' process, opens two local TCP connections to it (a command port and a data port one number above
' it), configures it with a chain of text commands, and relays session data between the TNC and a
' B2Protocol object. Commands go out through TNCCommandToSend, which waits for the TNC's CMD reply
' by polling the blnCmd flag that the command-response handler sets. Most responses, and all
' incoming data, go onto three synchronized queues, and tmrPoll_Tick drains them to update labels,
' open or close connections and feed bytes to B2Protocol. Load reads the settings that Activated
' then uses to start the TNC, and FormClosed closes the ports and kills the TNC process.
Option Compare Text

Imports nsoftware.IPWorks				'Version 11
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports TNCKissInterface
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' With Option Compare Text, every = and Select Case string test in this class ignores case. So
''' strParts(1) = "TRUE", the uppercased link states matched against mixed-case Case labels, and
''' strCommand = "Disconnect" all match whatever the casing.
''' </summary>
Public Class WINMORSession

	''' <summary>
	''' Set True in Load and False at the end of FormClosed; Active() reports it.
	''' </summary>
	Dim blnActive As Boolean
	Dim blnRestarting As Boolean
	Dim blnBusy As Boolean
	''' <summary>
	''' Command handshake flag. It is cleared before a command is sent and set when the TNC answers
	''' with the single word CMD; TNCCommandToSend and OpenCommandPort poll it.
	''' </summary>
	Dim blnCmd As Boolean
	''' <summary>
	''' Set when a call is started, so that a later Disconnected state without a connection is
	''' logged as a failure.
	''' </summary>
	Dim blnConnecting As Boolean
	Dim blnConnected As Boolean
	''' <summary>
	''' True when a peer-to-peer connection arrives while no outgoing call was in progress; passed
	''' to B2Protocol.B2OnConnected.
	''' </summary>
	Dim blnInbound As Boolean
	Dim blnIsOpen As Boolean
	''' <summary>
	''' Set when the TNC reports DISCONNECTED; the next timer tick clears it and sends a Busy query.
	''' </summary>
	Dim blnRequestBusy As Boolean
	Dim blnRequestDisconnect As Boolean
	Dim blnPeerToPeer As Boolean
	''' <summary>
	''' True while B2Protocol sends binary data, so outgoing bytes are not echoed into the session
	''' text box.
	''' </summary>
	Dim blnSuppressEcho As Boolean
	''' <summary>
	''' Time at which the timer sends Disconnect. It starts a year ahead so nothing fires until
	''' B2Disconnect sets a real deadline, and a DISCONNECTED reply pushes it a year out again.
	''' </summary>
	Dim dttDisconnect As Date = Now.AddYears(1)
	''' <summary>
	''' Start and end of the connection, used for the throughput summary. The end is set equal to
	''' the start on connect, so a zero span means no Disconnecting or closing state was seen.
	''' </summary>
	Dim dttStartSession As Date
	Dim dttEndSession As Date
	''' <summary>
	''' Tuning offset from the TNC's OFFSET reply; the timer shows it on lblTune only when it
	''' changes.
	''' </summary>
	Dim intOffset As Integer
	''' <summary>
	''' Highest bytes-per-minute value seen this session, from BUFFERS replies and from the average
	''' worked out at disconnect.
	''' </summary>
	Dim intPeakBPM As Integer
	''' <summary>
	''' Sum of the two byte totals in the last BUFFERS reply.
	''' </summary>
	Dim intTotalSessionBytes As Integer
	''' <summary>
	''' Id of the TNC process started by this form; -1 means none is known.
	''' </summary>
	Dim intTNCProcessId As Integer = -1
	Private WithEvents objB2Protocol As B2Protocol
	Private WithEvents objIPPortData As Ipport
	Private WithEvents objIPPortCommands As Ipport
	Private WithEvents objIPPortTelnet As Ipport
	Friend objRadio As Radio

	''' <summary>
	''' Raw byte arrays from the data port, passed to B2Protocol by the timer.
	''' </summary>
	Private queTNCData As Queue = Queue.Synchronized(New Queue)
	''' <summary>
	''' Status entries, each a single letter tag followed by text: A busy text, B bandwidth, C link
	''' state, D new connection, F fault.
	''' </summary>
	Private queTNCStatus As Queue = Queue.Synchronized(New Queue)
	''' <summary>
	''' BUFFERS progress text, stored as bytes and decoded by the timer into lblProgress.
	''' </summary>
	Private queBufferStatus As Queue = Queue.Synchronized(New Queue)

	''' <summary>
	''' Callsign taken from the TNC's CONNECTED reply.
	''' </summary>
	Private strRemoteCallsign As String
	Private strSelectedSOLRITRASites() As String

	Public Function Active() As Boolean
		Return blnActive
	End Function

	''' <summary>
	''' Sends one command line to the TNC. It returns True without sending while restarting or when
	''' there is no command port, and returns True after RestartSession if the port has dropped.
	''' Otherwise it waits up to 10 seconds, checking blnCmd every 10 ms, for the CMD reply. On a
	''' send error or a timeout it calls RestartSession and returns False, which makes Activated
	''' stop its setup chain.
	''' </summary>
	Public Function TNCCommandToSend(ByVal strCommand As String) As Boolean
		If blnRestarting Then Return True
		If objIPPortCommands Is Nothing Then Return True

		' Cleared before sending so that a CMD left over from an earlier command is not taken as
		' the reply to this one.
		blnCmd = False

		If Not objIPPortCommands.Connected Then
			RestartSession()
			Return True
		End If

		Try
			objIPPortCommands.SendLine(strCommand)
		Catch
			RestartSession()
			Return False
		End Try

		System.Threading.Thread.Sleep(10)

		' These three commands return at once without waiting for CMD. blnCmd is set as if
		' acknowledged. Break and BREAK are not in this list, so they wait.
		If strCommand = "Disconnect" Or strCommand = "Robust True" Or strCommand = "Robust False" Then
			blnCmd = True
			Return True
		End If

		Dim objExpiration As DateTime = Now.AddSeconds(10)

		Do While True
			System.Threading.Thread.Sleep(10)

			If blnCmd Then Return True
			If objExpiration < Now Then
				RestartSession()
				Return False
			End If
		Loop

	End Function

	''' <summary>
	''' Appends a "CALLSIGN|kHz" line to WINMOR Peer Stations.dat, only in peer-to-peer mode and
	''' only once per callsign and frequency pair. For example, a center frequency of 7103.5 is
	''' written as "|7103.500" after the callsign. The callsign must pass the MARS/SHARES test when
	''' the own callsign is one, and the amateur test otherwise.
	''' </summary>
	Private Sub AddStationToP2PFile()
		' Creates a record of p2p stations

		If Not blnPeerToPeer Then Return

		Dim dblFrequency As Double
		Dim strCallsign As String = txtRemoteCallsign.Text.Trim.ToUpper
		If objSELSALORInterop.IsSHARESorMARScallsign(strMyCallsign) Then
			If Not objSELSALORInterop.IsSHARESorMARScallsign(strCallsign) Then Return
		Else
			If Not IsValidCallsign(strCallsign) Then Return
		End If
		If Not IsNumeric(txtCenterFrequency.Text) Then Return
		' Implicit string-to-Double conversion; IsNumeric has already been checked. Values below
		' 1800 kHz are not recorded.
		dblFrequency = txtCenterFrequency.Text
		If dblFrequency < 1800 Then Return

		Dim strTempData As String

		If My.Computer.FileSystem.FileExists(strDataDirectory & "WINMOR Peer Stations.dat") Then
			strTempData = My.Computer.FileSystem.ReadAllText(strDataDirectory & "WINMOR Peer Stations.dat")
		Else
			strTempData = ""
		End If

		Dim strEntry As String = strCallsign & "|" & Format(dblFrequency, "0.000") & vbCrLf
		' Prefixing the file text with CRLF lets the first line match as well. Because the entry
		' ends in CRLF, only a whole identical line counts as a duplicate.
		If (vbCrLf & strTempData).IndexOf(vbCrLf & strEntry) <> -1 Then Return

		strTempData &= strEntry
		My.Computer.FileSystem.WriteAllText(strDataDirectory & "WINMOR Peer Stations.dat", strTempData, False)

	End Sub

	''' <summary>
	''' Blocks the calling thread for one second, then sends Disconnect without waiting for CMD.
	''' </summary>
	Private Sub DisconnectRequest()
		System.Threading.Thread.Sleep(1000)
		TNCCommandToSend("Disconnect")
	End Sub

	''' <summary>
	''' ASCII-encodes the text and returns its MD5 digest as 32 uppercase hex characters.
	''' BitConverter writes dash-separated pairs, and the dashes are removed.
	''' </summary>
	Private Function GenerateHash(ByVal SourceText As String) As String
		'Encode the string into a byte array
		Dim Source() As Byte = System.Text.Encoding.ASCII.GetBytes(SourceText)

		'Calculate the MD5 Hash
		Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
		Dim Result() As Byte = MD5.ComputeHash(Source)

		'Return the hexadecimal representation
		Return BitConverter.ToString(Result).Replace("-", "")
	End Function

	''' <summary>
	''' Uppercases the callsign and drops any suffix starting at the first "-". It returns "" for an
	''' invalid callsign; otherwise it hashes the prefixed text, then hashes that 32-character hex
	''' result again.
	''' </summary>
	Private Function GenerateWinmorKey(ByVal strCallsign As String) As String

		strCallsign = strCallsign.ToUpper
		If strCallsign.Contains("-") Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf("-"))
		If Not IsValidCallsign(strCallsign) Then Return ""

		Return GenerateHash(GenerateHash("WINMOR - " & strCallsign))

	End Function

	Private Sub Log(ByVal strEntry As String)

		' Chr(13) line ends become CRLF for the text box. The event log gets a SELSALOR or P2P prefix.
		txtWINMORSession.AppendText(strEntry.Replace(Chr(13), vbCrLf))

		If Not blnPeerToPeer Then
			EventsLog("WM SELSALOR " & strEntry)
		Else
			EventsLog("WM P2P " & strEntry)
		End If


	End Sub

	Private Sub mnuCenterFrequency_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCenterFrequency.Click
		txtCenterFrequency.Focus()
	End Sub

	''' <summary>
	''' In SELSALOR mode it opens the channel selector. A 500 or 1600 mode sets the TNC bandwidth,
	''' and a channel above 1.8 MHz fills in the callsign and frequencies before the radio is tuned.
	''' In peer-to-peer mode it only shows the peer selector.
	''' </summary>
	Private Sub mnuChannelSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChannelSelection.Click

		If Not blnPeerToPeer Then
			If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") Then
				Dim objChannelSelector As New ChannelsSelector
				Dim selectedChannel As HFChannel

				selectedChannel = objChannelSelector.ShowSelector(21, 22, objRadio)
				If selectedChannel.Mode = "500" Or selectedChannel.Mode = "1600" Then TNCCommandToSend("BW " & selectedChannel.Mode.ToString)

				If selectedChannel.Frequency > 1800000 Then
					txtRemoteCallsign.Text = selectedChannel.Callsign
					' The channel frequency is in Hz. 7103500 becomes center 7103.500 kHz and dial
					' 7102.000 kHz (1.5 kHz lower). Writing the center text also raises its
					' TextChanged handler.
					txtCenterFrequency.Text = Format(selectedChannel.Frequency / 1000, "0.000")
					txtDialFrequency.Text = Format((CDbl(txtCenterFrequency.Text) - 1.5), "0.000")
				End If

			Else
				MsgBox("SOLRITRA channels data not found...", MsgBoxStyle.Information)
			End If

			If KHzToHz(txtCenterFrequency.Text) > 0 Then objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text))
		Else

			Dim objPeerSelector As New PeerSelector
			objPeerSelector.ShowDialog()
		End If

	End Sub

	Private Sub mnuDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDial.Click
		txtCenterFrequency.Focus()
	End Sub

	Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
		Close()
	End Sub

	''' <summary>
	''' Switches between SELSALOR and peer-to-peer modes. Each mode keeps its own remote callsign
	''' and center frequency in its own INI section: the current values are saved and the other
	''' mode's values are loaded. The TNC is told to stop or start listening, and B2Protocol is
	''' given the new mode.
	''' </summary>
	Private Sub mnuSessionType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSessionType.Click

		' Runs before the flag flips so that the peer being left is recorded; in SELSALOR mode the
		' call does nothing.
		AddStationToP2PFile()

		If blnPeerToPeer Then
			blnPeerToPeer = False
			objINIFile.WriteString("WINMOR P2P", "Remote Callsign", txtRemoteCallsign.Text.Trim)
			objINIFile.WriteString("WINMOR P2P", "Center Frequency", txtCenterFrequency.Text.Trim)
			' Restore prior frequency from ini file
			txtRemoteCallsign.Text = objINIFile.GetString("WINMOR SELSALOR", "Remote Callsign", "")
			txtCenterFrequency.Text = objINIFile.GetString("WINMOR SELSALOR", "Center Frequency", "")
			mnuSessionType.Text = "Switch to Peer-to-Peer Session"
			Text = " WINMOR SELSALOR Session - " & strMyCallsign
			strCurrentSession = "WINMOR SELSALOR"
			TNCCommandToSend("Listen False")
			If Not blnPeerToPeer Then
				lblStatus.Text = "Disconnected"
			Else
				lblStatus.Text = "Disconnected/Listening"
			End If

		Else
			blnPeerToPeer = True
			objINIFile.WriteString("WINMOR SELSALOR", "Remote Callsign", txtRemoteCallsign.Text.Trim)
			objINIFile.WriteString("WINMOR SELSALOR", "Center Frequency", txtCenterFrequency.Text.Trim)
			' Restore prior frequency from ini file
			txtRemoteCallsign.Text = objINIFile.GetString("WINMOR P2P", "Remote Callsign", "")
			txtCenterFrequency.Text = objINIFile.GetString("WINMOR P2P", "Center Frequency", "")
			mnuSessionType.Text = "Switch to Tortatra Session"
			Text = " WINMOR Peer-to-Peer Session - " & strMyCallsign
			strCurrentSession = "WINMOR P2P"
			TNCCommandToSend("Listen True")

			If Not blnPeerToPeer Then
				lblStatus.Text = "Disconnected"
			Else
				lblStatus.Text = "Disconnected/Listening"
			End If

		End If

		objB2Protocol.B2PeerToPeer = blnPeerToPeer

	End Sub

	''' <summary>
	''' Toggles the TNC window setting, sends it, and saves it at once with a flush.
	''' </summary>
	Private Sub mnuShowTNC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowTNC.Click
		blnWMShowTNC = Not blnWMShowTNC
		TNCCommandToSend("Show " & blnWMShowTNC.ToString)
		objINIFile.WriteBoolean("WINMOR TNC", "Show TNC", blnWMShowTNC)
		objINIFile.Flush()
	End Sub

	''' <summary>
	''' Validates the remote callsign and the dial frequency, asks for confirmation on a busy
	''' channel, and locks the menus. It then sets the drive level, tunes the radio and sends
	''' Connect. The outcome arrives later as a CONNECTED reply or a Disconnected state handled by
	''' the timer.
	''' </summary>
	Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click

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

		' The range is 1.8 MHz to 450 MHz in Hz, checked on the dial field that TextChanged
		' derives from the center frequency.
		If KHzToHz(txtDialFrequency.Text) < 1800000 Or KHzToHz(txtDialFrequency.Text) > 450000000 Then
			MsgBox("Frequency out of range!  Enter center frequency in KHz", MsgBoxStyle.Information, "Frequency out of Range")
			Exit Sub
		End If

		If lblBusy.Text.IndexOf("Busy") > -1 Then
			If MsgBox("The channel appears busy... Continue with Connect?", MsgBoxStyle.YesNo, "Busy Channel!") = MsgBoxResult.No Then Exit Sub
		End If

		mnuSetup.Enabled = False
		mnuSessionType.Enabled = False
		mnuChannelSelection.Enabled = False
		mnuStart.Enabled = False
		mnuStop.Enabled = True
		mnuAbort.Enabled = True
		TNCCommandToSend("DriveLevel " & intWMDriveLevel.ToString)
		' The center field is in kHz, so 7103.500 becomes 7103500 Hz.
		If txtCenterFrequency.Text <> "" Then objRadio.SetFrequency(CDbl(txtCenterFrequency.Text) * 1000)
		Log("*** Calling " & txtRemoteCallsign.Text.Trim & Chr(13))
		' Set before Connect so that a Disconnected state with no connection is logged as a
		' failure with this callsign.
		blnConnecting = True
		TNCCommandToSend("Connect " & txtRemoteCallsign.Text.Trim)
		AddStationToP2PFile()
	End Sub

	''' <summary>
	''' Break waits for its CMD reply; after the one-second pause, Disconnect is sent without
	''' waiting.
	''' </summary>
	Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click
		mnuStop.Enabled = False
		TNCCommandToSend("Break")
		System.Threading.Thread.Sleep(1000)
		TNCCommandToSend("Disconnect")
	End Sub

	''' <summary>
	''' Passes the center frequency in Hz (0 if the text is not numeric) to the setup dialog, and
	''' restarts the session only when the dialog returns OK.
	''' </summary>
	Private Sub mnuTNCSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click

		Dim objWINMORSetup As New WINMORSetup

		If IsNumeric(txtCenterFrequency.Text) Then
			objWINMORSetup.TestFrequency(CDbl(txtCenterFrequency.Text) * 1000)
		Else
			objWINMORSetup.TestFrequency(0)
		End If

		If objWINMORSetup.ShowDialog = Windows.Forms.DialogResult.OK Then RestartSession()

	End Sub

	Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
		TNCCommandToSend("DirtyDisconnect")
	End Sub

	''' <summary>
	''' Assigning DataToSendB sends the bytes on the data connection. The echo uses GetString with
	''' -1 as the length.
	''' </summary>
	Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend
		'Handle data received from B2F and send to TNC object

		objIPPortData.DataToSendB = bytData
		If blnSuppressEcho = False Then Log("   " & GetString(bytData, 0, -1))
	End Sub

	''' <summary>
	''' Break sends BREAK and waits for CMD. The Disconnect itself is not sent here: the timer sends
	''' it on its first tick after Delay seconds, so a Delay of 0 means the next tick.
	''' </summary>
	Private Sub OnB2Disconnect(Optional ByVal Delay As Integer = 0, Optional ByVal Break As Boolean = False) Handles objB2Protocol.B2Disconnect
		If Break Then TNCCommandToSend("BREAK")
		dttDisconnect = Now.AddSeconds(Delay)
		blnRefreshRequest = True
	End Sub

	Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log
		Log(strText)
	End Sub

	''' <summary>
	''' Binary transfer turns Robust off (Robust False) and its end turns it back on, with echo
	''' suppressed for the same span.
	''' </summary>
	Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2SendingBinary
		'In Binary transmission mode
		blnSuppressEcho = blnValue
		Me.TNCCommandToSend("Robust " & (Not blnValue).ToString)
	End Sub

	''' <summary>
	''' Only queues the bytes; tmrPoll_Tick hands them to B2Protocol.
	''' </summary>
	Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn
		queTNCData.Enqueue(e.TextB)
	End Sub

	Private Sub OnLinkFault(ByVal strFault As String)

		Exceptions("[WINMORSession.OnLinkFauld] LINK FAULT REPORT: " & strFault)

	End Sub

	''' <summary>
	''' Called by the timer for a D entry. It resets the session counters and clears the text box.
	''' An invalid remote callsign gets an immediate Disconnect and B2Protocol is not told.
	''' Otherwise it asks for the bandwidth and tells B2Protocol whether the link is inbound.
	''' </summary>
	Private Sub OnNewConnection()

		blnConnecting = False
		blnConnected = True
		blnInbound = False
		blnSuppressEcho = False
		blnRequestDisconnect = False
		intPeakBPM = 0
		lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"

		intTotalSessionBytes = 0
		dttStartSession = Now
		' Ending equal to starting marks that no end time has been recorded yet; OnNewLinkStatus
		' relies on this.
		dttEndSession = dttStartSession
		
		mnuSetup.Enabled = False
		mnuSessionType.Enabled = False
		mnuChannelSelection.Enabled = False

		EventsLog(Chr(13))
		txtWINMORSession.Clear()

		If blnPeerToPeer Then
			Log("*** Connected to Peer: " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & Chr(13))
		Else
			Log("*** Connected to SELSALOR SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & "  USB Dial: " & txtDialFrequency.Text & Chr(13))
		End If

		If Not IsValidCallsign(strRemoteCallsign) Then
			TNCCommandToSend("Disconnect")
			Exit Sub
		End If

		' The reply "BW n" becomes a B entry whose text is shown in lblBusy.
		TNCCommandToSend("BW")

		If blnPeerToPeer Then
			' This allows an alreading polling SELSALOR session setup to status an Inbound p2p request
			If mnuStart.Enabled Then
				mnuStart.Enabled = False
				mnuStop.Enabled = True
				blnInbound = True
			End If
		Else
			blnInbound = False
		End If

		objB2Protocol.B2OnConnected(strRemoteCallsign, blnInbound)

	End Sub

	''' <summary>
	''' Retries for up to 10 seconds in total. Each pass reconnects by toggling Connected, then
	''' waits while connected for the TNC's CMD greeting, returning True as soon as it arrives. If
	''' the link stays up but no CMD comes before 10 seconds, it returns False. If the link drops,
	''' it turns Linger off, waits 500 ms and tries again.
	''' </summary>
	Private Function OpenCommandPort() As Boolean
		' Proceduree to open a TCP/IP port to the WMTNC
		Dim objStart As DateTime = Now

		objIPPortCommands = New Ipport

		Do While Now.Subtract(objStart).TotalSeconds < 10
			Try
				With objIPPortCommands
					.Linger = True
					.KeepAlive = True
					.AcceptData = True
					' With EOL set to CR, the command connection delivers replies line by line to
					' OnTNCCommandResponse.
					.EOL = Chr(13)
					.RemoteHost = "127.0.0.1"
					.RemotePort = intWMCommandPort
					.Connected = False
					System.Threading.Thread.Sleep(10)
					' Cleared just before connecting so that only a CMD on this new connection
					' counts.
					blnCmd = False
					.Connected = True
					System.Threading.Thread.Sleep(100)
				End With
			Catch

			End Try

			Do While objIPPortCommands.Connected
				If Now.Subtract(objStart).TotalSeconds > 10 Then
					Exceptions("[WINMORSession.OpenCommandPort] CMD Response 10 sec Timeout")
					Return False
				End If
				If blnCmd Then
					Return True
				End If
				System.Threading.Thread.Sleep(50)
			Loop
			If Not objIPPortCommands.Connected Then
				objIPPortCommands.Linger = False
				System.Threading.Thread.Sleep(500)
			End If
		Loop

		Exceptions("[WINMORSession.OpenCommandPort] 10 sec Timeout. Could not connect to TNC Command Port on port " &  _
			intWMCommandPort.ToString)
		Return False

	End Function

	''' <summary>
	''' Connects to the data port on the local host. On an exception it logs, sets
	''' blnRestartSession, closes the form and returns False. Otherwise it polls every 100 ms for up
	''' to 10 seconds and returns whether the port is connected.
	''' </summary>
	Private Function OpenDataPort() As Boolean

		objIPPortData = New Ipport

		Try
			With objIPPortData
				.Linger = True
				.KeepAlive = True
				.AcceptData = True
				.Connect("127.0.0.1", intWMDataport)
			End With
		Catch
			Exceptions("[WINMORSession.OpenDataPort] " & Err.Description)
			Exceptions("[WINMORSession.OpenDataPort] Unable to open TCP/IP port - 127.0.0.1:" & intWMDataport.ToString & " - restarting session")
			blnRestartSession = True
			Me.Close()
			Return False
		End Try

		Dim DelayTime As DateTime = Now.AddSeconds(10)
		Do While True
			If DelayTime < Now Then Exit Do
			If objIPPortData.Connected Then Exit Do
			System.Threading.Thread.Sleep(100)
		Loop

		Return objIPPortData.Connected

	End Function

	''' <summary>
	''' Maps a TNC link state to label text. The states arrive uppercased, but Option Compare Text
	''' lets them match these mixed-case labels. Disconnected re-enables the menus and logs either a
	''' session summary or a failed call. Disconnecting and any unknown state record the end time.
	''' </summary>
	Private Sub OnNewLinkStatus(ByVal strStatus As String)

		Dim strLinkStatus As String
		Dim dblConnectTime As Double

		Select Case strStatus

			Case "ConnectPending"
				strLinkStatus = "Connection pending - Connection frame not yet accepted"""

			Case "Offline"
				strLinkStatus = "Off line"

			Case "Disconnected"
				mnuSetup.Enabled = True
				mnuSessionType.Enabled = True
				mnuChannelSelection.Enabled = True
				mnuStart.Enabled = True
				mnuStop.Enabled = False
				mnuAbort.Enabled = False

				If Not blnPeerToPeer Then
					strLinkStatus = "Disconnected"
				Else
					strLinkStatus = "Disconnected/Listening"
				End If

				dblConnectTime = dttEndSession.Subtract(dttStartSession).TotalMinutes

				' With no recorded end time, the duration runs up to now instead.
				If dblConnectTime = 0 Then
					' This must be a programmatic disconnect because no viable frames were received
					dblConnectTime = Now.Subtract(dttStartSession).TotalMinutes
				End If

				If blnConnected Then

					If blnPeerToPeer Then
						Log("*** Disconnected from Peer: " & strRemoteCallsign & " @ " & TimestampEx() & Chr(13))
					Else
						Log("*** Disconnected from SELSALOR SOLRITRA: " & strRemoteCallsign & " @ " & TimestampEx() & Chr(13))
					End If

					' Example: 12000 bytes over 4.0 minutes gives an average of 3000 bytes/min.
					' The peak shown is the larger of that average and the highest BUFFERS peak.
					intPeakBPM = Math.Max(intPeakBPM, intTotalSessionBytes / dblConnectTime)
					Log("*** Session: " & Format(dblConnectTime, "##0.0") & " min;  Avg Thruput: " & CInt(intTotalSessionBytes / dblConnectTime).ToString & " Bytes/min;" _
						& "   1 Min Peak Thruput: " & intPeakBPM.ToString & " Bytes/min" & Chr(13))

				ElseIf blnConnecting Then
					Log("*** Failure with " & txtRemoteCallsign.Text.Trim & Chr(13))
					blnConnecting = False
				End If

				blnConnected = False

			Case "Connecting"
				strLinkStatus = "Connecting - Sending repeated connect requests"

			Case "ISS"
				strLinkStatus = "Connected - In sending state"

			Case "ISSModeShift"
				strLinkStatus = "Connected - Shifting to receive state"

			Case "IRS"
				strLinkStatus = "Connected - In receiving state"

			Case "IRSModeShift"
				strLinkStatus = "Connected - Shifting to transmit state"

			Case "IRStoISS"
				strLinkStatus = "Connected - In state transition"

			Case "Disconnecting"
				strLinkStatus = "Disconnecting from the remote station"
				dttEndSession = Now

			Case Else
				strLinkStatus = "Closing radio session"
				dttEndSession = Now

		End Select

		lblStatus.Text = strLinkStatus

	End Sub

	''' <summary>
	''' Parses one CR-terminated reply from the command port. It uppercases the reply and splits it
	''' on spaces. Multi-word replies are turned into queue entries or handled directly: PTT drives
	''' the radio, a speed test result shows a box, and MONCALL writes the heard log. Single words
	''' are CMD (the acknowledgment for TNCCommandToSend) and DISCONNECTED.
	''' </summary>
	Private Sub OnTNCCommandResponse(ByVal s As Object, ByVal e As IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn

		Dim strResponse As String
		Dim strData As String
		Dim strParts() As String

		strResponse = e.Text.Trim
		If strResponse = "" Then Exit Sub

		strData = strResponse.ToUpper
		strParts = strData.Split(CChar(" "))

		If strParts.Length > 1 Then

			Select Case strParts(0)

				Case "PTT"
					If objRadio IsNot Nothing Then objRadio.PTT(strParts(1))

				Case "NEWSTATE"
					queTNCStatus.Enqueue("C" & strParts(1))

				Case "CONNECTED"
					' Replace removes every "-0" in the text, so an SSID of -0 is dropped while -1
					' and above stay.
					strRemoteCallsign = strParts(1).Replace("-0", "")
					queTNCStatus.Enqueue("D")

				Case "BW"
					If strParts(1) <> "0" Then queTNCStatus.Enqueue("B" & strParts(1))

				Case "FAULT"
					' Uses the original-case reply, so the fault text keeps its casing.
					queTNCStatus.Enqueue("F" & strResponse)

				Case "SPEEDTEST"
					MsgBox("Computer speed test result: " & strParts(1), MsgBoxStyle.Information)

				Case "BUSY"
					If strParts(1) = "TRUE" Then
						blnBusy = True
					Else
						blnBusy = False
					End If
					If blnBusy Then queTNCStatus.Enqueue("AChannel Busy") Else queTNCStatus.Enqueue("AChannel Free")

				Case "BUFFERS"
					' Example: "BUFFERS 0 1200 0 800 450" gives a total of 2000 bytes and the text
					' "In:0/1200  Out:0/800  BPM:450/450" when the earlier peak was lower. The
					' fields are converted implicitly, so a short or non-numeric reply throws
					' here.
					Dim intPeak As Integer = strParts(5)
					If intPeakBPM < intPeak Then intPeakBPM = intPeak
					intTotalSessionBytes = CInt(strParts(2)) + CInt(strParts(4))
					queBufferStatus.Enqueue(GetBytes("In:" & strParts(1) & "/" & strParts(2) & "  Out:" & strParts(3) & "/" & strParts(4) & "  BPM:" & intPeakBPM.ToString & "/" & strParts(5)))

				Case "OFFSET"
					intOffset = CInt(strParts(1))

				Case "MONCALL"
					OnWMCallsignHeard(strResponse)

			End Select
		Else

			Select Case strParts(0)

				Case "CMD"
					blnCmd = True

				' Resets the offset and echo, cancels any pending timed disconnect by pushing it a
				' year out, and has the timer re-query busy status.
				Case "DISCONNECTED"
					intOffset = 0
					blnSuppressEcho = False
					dttDisconnect = Now.AddYears(1)
					queTNCStatus.Enqueue("AChannel Free")
					blnRequestBusy = True

			End Select

		End If

	End Sub

	''' <summary>
	''' Handles both Activated and Shown, but the static flag makes the body run once. It makes sure
	''' audio devices are configured, kills a TNC left running from an earlier run, and starts a new
	''' one. It opens both ports and sends the setup commands in order. Any failure jumps to
	''' InitDone with blnIsOpen still False, which shows the failure label and keeps Start disabled.
	''' </summary>
	Private Sub WINMOR_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated, MyBase.Shown
		System.Windows.Forms.Application.DoEvents()
		Static blnInitializing As Boolean

		If blnInitializing Then Exit Sub

		blnInitializing = True

		If My.Computer.FileSystem.FileExists(strExecutionDirectory & "WINMOR TNC.exe") = False Then
			Log("*** The WINMOR TNC.exe is not found in the program directory..." & Chr(13))
			MsgBox("The WINMOR TNC.exe is not found in the program directory...", MsgBoxStyle.Information)
			Me.Close()
			Exit Sub
		End If

		If objINIFile.GetString("WINMOR TNC", "Capture Device", "") = "" Or _
		objINIFile.GetString("WINMOR TNC", "Playback Device", "") = "" Then
			Dim objWINMORSetup As New WINMORSetup
			' An OK from setup restarts the session and leaves; blnInitializing stays True, so
			' this body does not run again on this form.
			If objWINMORSetup.ShowDialog = Windows.Forms.DialogResult.OK Then
				RestartSession()
				Exit Sub
			End If
		End If

		If (objINIFile.GetString("WINMOR TNC", "Capture Device", "") = "" Or _
			objINIFile.GetString("WINMOR TNC", "Playback Device", "") = "") Then
			Log("*** No Capture Device setup..." & Chr(13))
			Me.Close()
			Exit Sub
		End If

		System.Windows.Forms.Application.DoEvents()

		blnIsOpen = False

		If strCurrentSession = "WINMOR SELSALOR" Then
			Me.Text = " WINMOR Tortatra Session - " & strMyCallsign
			blnPeerToPeer = False
		Else
			Me.Text = " WINMOR Peer-to-Peer Session - " & strMyCallsign
			blnPeerToPeer = True
		End If

		objRadio = New Radio
		objB2Protocol = New B2Protocol
		objB2Protocol.B2PeerToPeer = blnPeerToPeer

		' A process id left in the INI file from an earlier run is killed first if that process still
		' runs the WINMOR TNC. Errors are
		' ignored because that process may already be gone.
		intTNCProcessId = objINIFile.GetInteger("WINMOR TNC", "Process Id", -1)

		If Not intTNCProcessId = -1 Then

			Try
				Dim objProc As System.Diagnostics.Process = Process.GetProcessById(intTNCProcessId)
				If objProc.ProcessName = "WINMOR TNC" Then
					objProc.Kill()
					Log("*** Existing WINMOR TNC process " & intTNCProcessId.ToString & " killed." & Chr(13))
					System.Threading.Thread.Sleep(1000)
				End If
			Catch
			End Try

		End If

		intTNCProcessId = -1

		Try
			' Starts the TNC minimized with focus, passing the TNC address and command port,
			' without waiting for it to exit; Shell returns the new process id.
			intTNCProcessId = Shell(strExecutionDirectory & "WINMOR TNC.exe " & strWMTNCAddress & " " & intWMCommandPort.ToString, vbMinimizedFocus, False, -1)
		Catch ex As Exception
			Exceptions("WINMORSession.Activated] Err: " & ex.ToString)
			GoTo InitDone
		End Try

		If intTNCProcessId <= 0 Then
			Log("*** Failure to start WINMOR TNC.exe virtual TNC!" & Chr(13))
			MsgBox("Failure to start WINMOR TNC.exe virtual TNC!", MsgBoxStyle.Critical, "Virtual  TNC Failure")
			GoTo InitDone
		End If

		' Saved and flushed at once so that a later run can find and kill this process if it is
		' left behind.
		objINIFile.WriteInteger("WINMOR TNC", "Process Id", intTNCProcessId)
		objINIFile.Flush()

		If Not OpenCommandPort() Then
			Log("*** Failure to open Command Port " & intWMCommandPort.ToString & " to WINMOR TNC." & Chr(13) & "Check and make sure port is unused." & Chr(13))
			GoTo InitDone
		End If

		If Not OpenDataPort() Then
			Log("*** Failure to open Data Port " & intWMDataport.ToString & " to WINMOR TNC. Check and make sure port is unused." & Chr(13))
			GoTo InitDone
		End If

		If blnDoIoTrace Then
			If Not TNCCommandToSend("Log True") Then GoTo InitDone
			If Not TNCCommandToSend("DebugLog True") Then GoTo InitDone
		Else
			If Not TNCCommandToSend("Log False") Then GoTo InitDone
			If Not TNCCommandToSend("DebugLog False") Then GoTo InitDone
		End If

		' CODEC is turned off during setup and turned on last; only that final reply decides
		' whether the session counts as open.
		If Not TNCCommandToSend("CODEC False") Then GoTo InitDone
		If Not TNCCommandToSend("ProcessId") Then GoTo InitDone
		If Not TNCCommandToSend("MYC " & strMyCallsign) Then GoTo InitDone
		If Not TNCCommandToSend("Capture " & strWMCaptureDevice) Then GoTo InitDone
		If Not TNCCommandToSend("Playback " & strWMPlaybackDevice) Then GoTo InitDone
		If Not TNCCommandToSend("GridSquare " & strMyGridSquare.ToUpper) Then GoTo InitDone
		If blnWMMorseIdEnabled Then
			If Not TNCCommandToSend("CWID True") Then GoTo InitDone
		Else
			If Not TNCCommandToSend("CWID False") Then GoTo InitDone
		End If
		If Not TNCCommandToSend("Autobreak True") Then GoTo InitDone
		If Not TNCCommandToSend("Busylock False") Then GoTo InitDone

		If Not blnPeerToPeer Then
			If Not TNCCommandToSend("Listen False") Then GoTo InitDone
		Else
			If Not TNCCommandToSend("Listen True") Then GoTo InitDone
		End If

		Dim strPTTPort As String = objINIFile.GetString("WINMOR", "PTT Port", "External")

		' VOX is enabled only when the PTT Port setting is "External", the default.
		If Not Me.TNCCommandToSend("VOX " & (strPTTPort = "External").ToString) Then GoTo InitDone
		If Not TNCCommandToSend("FECRcv False") Then GoTo InitDone
		If Not TNCCommandToSend("BW " & intWMBandwidth.ToString) Then GoTo InitDone
		If Not TNCCommandToSend("Show " & blnWMShowTNC.ToString) Then GoTo InitDone
		If Not TNCCommandToSend("Busy") Then GoTo InitDone
		If Not TNCCommandToSend("Robust True") Then GoTo InitDone

		If Not TNCCommandToSend("Suffix " & strMyCallsignSuffix) Then GoTo InitDone

		blnIsOpen = TNCCommandToSend("CODEC True")

InitDone:
		mnuWinmor.Enabled = True

		Cursor = System.Windows.Forms.Cursors.Default

		If blnIsOpen Then
			If Not blnPeerToPeer Then
				lblStatus.Text = "Disconnected"
			Else
				lblStatus.Text = "Disconnected/Listening"
			End If

			mnuStart.Enabled = True
			If objRadio Is Nothing Then objRadio = New Radio

			If KHzToHz(txtCenterFrequency.Text) > 0 Then objRadio.SetFrequency(KHzToHz(txtCenterFrequency.Text))

		Else
			lblStatus.ForeColor = Color.Red
			lblStatus.Text = "TNC initialization failed"
			mnuStart.Enabled = False
		End If

	End Sub

	''' <summary>
	''' Saves the window geometry and the current mode's callsign and frequency. It asks the TNC to
	''' close, drops and disposes both ports, and kills the TNC process if it is still listed. It
	''' then clears the stored process id and the current session. Geometry is written to the INI
	''' only in the Normal window state.
	''' </summary>
	Private Sub WINMOR_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		Static blnClosing As Boolean
		If Not blnClosing Then                         ' Ignore 2nd CloseReq (from the 2nd Dispose call)
			blnClosing = True

			intSessionTop = Me.Top
			intSessionLeft = Me.Left
			intSessionWidth = Me.Width
			intSessionHeight = Me.Height

			If Not blnPeerToPeer Then
				objINIFile.WriteString("WINMOR SELSALOR", "Remote Callsign", txtRemoteCallsign.Text.Trim)
				objINIFile.WriteString("WINMOR SELSALOR", "Center Frequency", txtCenterFrequency.Text.Trim)
			Else
				objINIFile.WriteString("WINMOR P2P", "Remote Callsign", txtRemoteCallsign.Text.Trim)
				objINIFile.WriteString("WINMOR P2P", "Center Frequency", txtCenterFrequency.Text.Trim)
			End If

			If Me.WindowState = FormWindowState.Normal Then
				objINIFile.WriteInteger("Session Form", "Top", Me.Top)
				objINIFile.WriteInteger("Session Form", "Left", Me.Left)
				objINIFile.WriteInteger("Session Form", "Width", Me.Width)
				objINIFile.WriteInteger("Session Form", "Height", Me.Height)
			End If

			' The peer record and the Close command need a live command connection.
			If objIPPortCommands IsNot Nothing AndAlso objIPPortCommands.Connected Then
				AddStationToP2PFile()
				TNCCommandToSend("Close")
			End If

			System.Threading.Thread.Sleep(1000)

			If objIPPortData IsNot Nothing Then objIPPortData.Disconnect()
			If objIPPortCommands IsNot Nothing Then objIPPortCommands.Disconnect()

			System.Threading.Thread.Sleep(1000)

			If Not objIPPortData Is Nothing Then
				objIPPortData.Disconnect()
				System.Windows.Forms.Application.DoEvents()
				objIPPortData.Dispose()
				objIPPortData = Nothing
			End If

			If Not objIPPortCommands Is Nothing Then
				objIPPortCommands.Disconnect()
				System.Windows.Forms.Application.DoEvents()
				objIPPortCommands.Dispose()
				objIPPortCommands = Nothing
			End If

			Dim blnOpen As Boolean
			Dim p As Process
			Dim procs() As Process
			Dim lCtr As Integer

			' The process is killed only if its saved id is still in the process list. The wait
			' checks HasExited every 100 ms, and errors from a process that is already gone are
			' ignored.
			procs = Process.GetProcesses
			For Each p In procs
				' Seek active WINMOR TNC process and kill
				If p.Id = intTNCProcessId Then
					blnOpen = True
					Exit For
				End If
			Next

			If blnOpen Then
				Try
					Dim objProc As System.Diagnostics.Process = Process.GetProcessById(intTNCProcessId)
					objProc.Kill()
					Do While True
						System.Threading.Thread.Sleep(100)
						If objProc.HasExited Then
							intTNCProcessId = -1
							Exit Do
						End If
						lCtr += 1
						If lCtr > 100000 Then Exit Do
					Loop

				Catch
				End Try
			End If

			objINIFile.WriteInteger("WINMOR TNC", "Process Id", -1)

			If objRadio IsNot Nothing Then objRadio.CloseRadio()

			strCurrentSession = ""
			objMain.UpdateMainStatusBar("No active session...", Nothing, False)
		End If
		blnActive = False
	End Sub

	''' <summary>
	''' Loads the settings that Activated relies on. The data port is always the command port plus
	''' one: 8500 gives 8501. The center frequency defaults to "0.000".
	''' </summary>
	Private Sub WINMOR_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		Cursor = System.Windows.Forms.Cursors.WaitCursor

		blnActive = True
		mnuWinmor.Enabled = False

		' strCurrentSession must be WINMOR SELSALOR or WINMOR P2P. Anything else closes the form.
		If strCurrentSession = "WINMOR SELSALOR" Then
			mnuSessionType.Text = "Switch to Peer-to-Peer Session"
			blnPeerToPeer = False
		ElseIf strCurrentSession = "WINMOR P2P" Then
			mnuSessionType.Text = "Switch to Tortatra Session"
			blnPeerToPeer = True
		Else
            Me.Close()
            Exit Sub
		End If

		lblStatus.Text = "Initializing the WINMOR TNC..."

		Me.Top = intSessionTop
		Me.Left = intSessionLeft
		Me.Width = intSessionWidth
		Me.Height = intSessionHeight

		If Not blnPeerToPeer Then
			txtRemoteCallsign.Text = objINIFile.GetString("WINMOR SELSALOR", "Remote Callsign", "")
			txtCenterFrequency.Text = objINIFile.GetString("WINMOR SELSALOR", "Center Frequency", "0.000")
		Else
			txtRemoteCallsign.Text = objINIFile.GetString("WINMOR P2P", "Remote Callsign", "")
			txtCenterFrequency.Text = objINIFile.GetString("WINMOR P2P", "Center Frequency", "0.000")
		End If

		blnWMShowTNC = objINIFile.GetBoolean("WINMOR TNC", "Show TNC", True)
		blnWMMorseIdEnabled = objINIFile.GetBoolean("WINMOR TNC", "Morse ID", True)
		blnWMShowTNC = objINIFile.GetBoolean("WINMOR TNC", "Show TNC", True)
		intWMBandwidth = objINIFile.GetInteger("WINMOR TNC", "Bandwidth", 500)
		intWMDriveLevel = objINIFile.GetInteger("WINMOR TNC", "Drive Level", 90)
		strWMCaptureDevice = objINIFile.GetString("WINMOR TNC", "Capture Device", "")
		strWMPlaybackDevice = objINIFile.GetString("WINMOR TNC", "Playback Device", "")
		intWMCommandPort = objINIFile.GetInteger("WINMOR TNC", "TCP Port", 8500)
		intWMDataport = intWMCommandPort + 1
		strWMTNCAddress = objINIFile.GetString("WINMOR TNC", "TNC Address", "127.0.0.1")

	End Sub

	''' <summary>
	''' Probes the command port by connecting and at once disconnecting. It returns False only when
	''' setting up the connection throws, and leaves objIPPortCommands as Nothing on success.
	''' </summary>
	Private Function TestForTNC() As Boolean

		' Proceduree to open a TCP/IP port to the WINMOR TNC
		objIPPortCommands = New Ipport

		Try
			With objIPPortCommands
				.Linger = True
				.KeepAlive = True
				.AcceptData = True
				.EOL = Chr(13)
				.RemoteHost = "127.0.0.1"
				.RemotePort = intWMCommandPort
				.Connected = False
				System.Threading.Thread.Sleep(10)
				.Connected = True
				System.Threading.Thread.Sleep(10)
			End With
		Catch
			Return False
		End Try

		objIPPortCommands.Disconnect()
		objIPPortCommands.Dispose()
		objIPPortCommands = Nothing
		Return True

	End Function

	''' <summary>
	''' Normalizes to three decimals, so "abc" becomes "0.000" and "7103.5" becomes "7103.500";
	''' setting Text raises TextChanged again.
	''' </summary>
	Private Sub txtCenterFrequency_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCenterFrequency.Leave
		If Not IsNumeric(txtCenterFrequency.Text) Then txtCenterFrequency.Text = "0"
		txtCenterFrequency.Text = Format(CDbl(txtCenterFrequency.Text), "0.000")
	End Sub

	''' <summary>
	''' Below 1.8 MHz the dial field is cleared. From 1.8 MHz up to 450 MHz, dial is center minus
	''' 1.5 kHz and the radio is tuned to the center. Example: 14110.000 gives dial 14108.500.
	''' </summary>
	Private Sub txtCenterFrequency_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCenterFrequency.TextChanged
        Dim strText As String = txtCenterFrequency.Text.Trim
        If strText = "" Then txtDialFrequency.Clear()

        If KHzToHz(strText) < 1800000 Then
            txtDialFrequency.Clear()
        ElseIf KHzToHz(strText) >= 1800000 And KHzToHz(strText) < 450000000 Then
            txtDialFrequency.Text = Format((KHzToHz(strText) / 1000 - 1.5), "0.000")
            If objRadio IsNot Nothing Then objRadio.SetFrequency(KHzToHz(strText))
        End If

	End Sub

	''' <summary>
	''' The dial field is derived, so a click sends the user to the center field.
	''' </summary>
	Private Sub txtDialFrequency_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDialFrequency.Click
		txtCenterFrequency.Focus()
	End Sub

	''' <summary>
	''' Runs on the form timer and does all queued UI work. In order: it sends a pending Busy query,
	''' fires a due timed disconnect, dispatches status entries by their tag letter, refreshes the
	''' tuning label on change, and passes received data to B2Protocol. Last, it shows buffer
	''' progress, where only the last queued text stays visible.
	''' </summary>
	Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick

		Dim strEntry As String
		Static intLastOffset As Integer

		If blnRequestBusy Then
			blnRequestBusy = False
			TNCCommandToSend("Busy")
		End If

		If dttDisconnect < Now Then
			' Re-arms for 10 seconds, so Disconnect is repeated every 10 seconds until a
			' DISCONNECTED reply pushes the deadline a year out.
			dttDisconnect = Now.AddSeconds(10)
			TNCCommandToSend("Disconnect")
		End If

		Do While queTNCStatus.Count > 0
			strEntry = queTNCStatus.Dequeue().ToString
			' Every entry starts with its tag letter, so index 0 always exists.
			Select Case strEntry(0)
				Case "A"c
					If strEntry = "AChannel Busy" Then
						lblBusy.ForeColor = Color.Red
					Else
						lblBusy.ForeColor = lblStatus.ForeColor
					End If
					lblBusy.Text = strEntry.Substring(1)
				Case "B"c
					lblBusy.Text = strEntry.Substring(1)
				Case "C"c
					OnNewLinkStatus(strEntry.Substring(1))
				Case "D"c
					OnNewConnection()
				Case "F"c
					OnLinkFault(strEntry.Substring(1))
			End Select
		Loop

		If Not intLastOffset = intOffset Then
			intLastOffset = intOffset
			If intOffset < 0 Then
				lblTune.Text = "Tune: " & intOffset.ToString
			ElseIf intOffset > 0 Then
				lblTune.Text = "Tune: +" & intOffset.ToString
			Else
				lblTune.Text = ""
			End If
		End If

		Do While queTNCData.Count > 0
			objB2Protocol.B2DataReceived(queTNCData.Dequeue)
		Loop

		Do While queBufferStatus.Count > 0
			lblProgress.Text = GetString(queBufferStatus.Dequeue, 0, -1)
		Loop

	End Sub

    ''' <summary>
    ''' Rewrites the heard log with the newest record first. It keeps older lines only when their
    ''' third field is a different callsign and their first two fields, read as a date and time, are
    ''' within 48 hours of the current UTC time. Each callsign therefore appears once. Reading stops
    ''' at the first blank line, and a write error is logged rather than thrown.
    ''' </summary>
    Public Sub OnWMCallsignHeard(ByVal strResponse As String)
        ' This creates the WMCallsigns Heard.log file
        ' Record consists of: Date, Time, Callsign, Grid Square, Frequency, Signal Quality

        ' Sample record
        ' MONCALL 2011-01-01 18:34:21 W1AW EM73 7.051960 78 39 0

        Dim strCallsignHistory As String

        strResponse = strResponse.Replace("MONCALL", Timestamp)

        If My.Computer.FileSystem.FileExists(strLogsDirectory & "WMCallsigns Heard.log") Then
            strCallsignHistory = My.Computer.FileSystem.ReadAllText(strLogsDirectory & "WMCallsigns Heard.log")
        Else
            strCallsignHistory = ""
        End If

        ' Add entry in the Maidenhead Database (if enabled)
        Dim strParts() As String = strResponse.Split(CChar(" "))
		AddGridSquare(strParts(2), strParts(3))

        ' Prepend new response with Date, Time, Callsign, Grid Square, Frequency, Signal Quality

        Dim strTempData As New StringBuilder
        Dim objResults As New StringReader(strCallsignHistory)
        Dim strLine As String
        Dim strItems() As String

		strTempData.Append(strResponse & vbCrLf)

        Do
            strLine = objResults.ReadLine
            If strLine Is Nothing Or strLine = "" Then Exit Do
            strItems = strLine.Split(CChar(" "))
            ' Under Option Compare Text this callsign match ignores case.
            If Not strItems(2) = strParts(2) Then
                ' Include all other prior entries less than max age
                If CDate(strItems(0) & " " & strItems(1)) > Date.UtcNow.AddHours(-48) Then strTempData.Append(strLine & vbCrLf)
            End If

        Loop

        Try
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "WMCallsigns Heard.log", strTempData.ToString, False)
        Catch
            Exceptions("[OnWMCallsignHeard] Err: " & Err.Description)
        End Try

        System.Threading.Thread.Sleep(100)

    End Sub

	''' <summary>
	''' Sends DirtyDisconnect and disables Abort until the Disconnected state enables it again.
	''' </summary>
	Private Sub AbortToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbort.Click
		mnuAbort.Enabled = False
		TNCCommandToSend("DirtyDisconnect")
	End Sub

End Class

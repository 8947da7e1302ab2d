' Runs one packet-radio connection from a form: Load reads the TNC settings and saved callsigns
' from the INI file and creates the B2 protocol object, and Start opens either a host-mode driver
' or a KISS driver and asks it to connect. Driver events reach the form through the shared queues
' quePacketTNCEvents and quePacketTNCStatus, which the poll timer drains; the timer also passes
' received bytes to the B2 protocol and carries out scheduled and idle disconnects. The B2
' protocol answers through its events, which send data, log, schedule a disconnect or abort. Load
' must run before Activated, Start and the timer, because it sets the driver choice and creates
' objB2Protocol.
Option Compare Text

Imports System.ComponentModel
Imports TNCKissInterface

Public Class PacketSession
	''' <summary>
	''' True from Load until FormClosed, and exposed through Active so other code can tell whether
	''' this form is open.
	''' </summary>
	Private blnActive As Boolean
	''' <summary>
	''' Set only when host-mode TNC initialization fails; it keeps Start disabled after a
	''' disconnect.
	''' </summary>
	Private blnNoTNC As Boolean

	''' <summary>
	''' Chosen once in Load from the TNC type string, and decides whether Start builds a PacketHost
	''' or a PacketKISS.
	''' </summary>
	Private blnUseHostMode As Boolean
	''' <summary>
	''' Set by the B2SendingBinary event so that binary transfers are not echoed into the session
	''' text.
	''' </summary>
	Private blnSuppressEcho As Boolean

	''' <summary>
	''' Time of the last connect, send or receive; the timer disconnects once it is more than five
	''' minutes old.
	''' </summary>
	Private dttActivity As Date
	''' <summary>
	''' Time at which the timer forces a disconnect; a value a year ahead means none is pending.
	''' </summary>
	Private dttDisconnect As Date = Now.AddYears(1)

	Private WithEvents objB2Protocol As B2Protocol

	''' <summary>
	''' Start leaves at most one of these two drivers non-null, so the other members simply test
	''' both.
	''' </summary>
	Private objPacketHost As PacketHost
	Private objPacketKISS As PacketKISS

	Public Function Active() As Boolean

		Return blnActive

	End Function

	''' <summary>
	''' Turns each bare CR into CRLF so the text box breaks lines, e.g. "a" &amp; vbCr &amp; "b"
	''' shows as two lines, while the events log gets the raw text with a "PAC " prefix.
	''' </summary>
	Private Sub Log(ByVal strEntry As String)

		txtPacketSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
		EventsLog("PAC " & strEntry)

	End Sub

	Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

		Me.Close()

	End Sub
	Private Sub mnuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click

		' An enabled Stop item is the sign of a connection in progress, so settings cannot change
		' under a live driver.
		If mnuStop.Enabled Then

			MsgBox("Not while a connection is in progress...", MsgBoxStyle.Information)

		Else

			Dim frmSetup As New PacketSetup

			frmSetup.ShowDialog()
			RestartSession()

		End If
	End Sub
	''' <summary>
	''' Validates the callsign, makes sure a TNC is configured, replaces any old driver with a fresh
	''' one and asks it to connect; success is reported later through the event queue.
	''' </summary>
	Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click

		txtPacketSession.Clear()
		Application.DoEvents()

		dttActivity = Now
		dttDisconnect = Now.AddYears(1)

		txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim
		txtRelayOne.Text = txtRelayOne.Text.Trim
		txtRelayTwo.Text = txtRelayTwo.Text.Trim

		If txtRemoteCallsign.Text <> "" AndAlso _
			IsValidCallsign(txtRemoteCallsign.Text) Then

			EventsLog("")

		Else

			MsgBox("Not a valid callsign...", MsgBoxStyle.Information)
			txtRemoteCallsign.Focus()
			Exit Sub


		End If

		' The timer starts before the configuration check so queued events, including open
		' failures, still reach the log on every exit path below.
		tmrPoll.Start()

		' With no TNC type or port, this press only runs setup and returns; the user presses Start
		' again, and the form closes if setup was cancelled with the settings still empty.
		If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then

			Dim objSetup As New PacketSetup

			If objSetup.ShowDialog = Windows.Forms.DialogResult.OK Then

				RestartSession()

			Else

				If strPacketTNCType = "" Or strPacketTNCSerialPort = "" Then Close()

			End If

			Exit Sub

		End If

		' Any driver left from an earlier session is closed first so only one serial link is open.
		If objPacketHost IsNot Nothing Then

			objPacketHost.Close()
			objPacketHost = Nothing

		End If

		If objPacketKISS IsNot Nothing Then

			objPacketKISS.Close()
			objPacketKISS = Nothing

		End If


		If blnUseHostMode Then

			objPacketHost = New PacketHost

			If objPacketHost.Open = False Then

				' The failure goes through the event queue so the timer logs it like any other TNC
				' event.
				quePacketTNCEvents.Enqueue("*** The packet TNC failed to open - see the Exceptions log" & vbCr)

				Exceptions("[PacketSession.mnuStart_Click] " & objPacketHost.ErrorDescription)

				Exit Sub

			End If

			Try

				If strMyShortenedCallsign <> "" Then

					Log("*** Starting packet connection using shortened call sign " & strMyShortenedCallsign & vbCr)

				End If

				objPacketHost.Connect(txtRemoteCallsign.Text.Trim, txtRelayOne.Text.Trim, txtRelayTwo.Text.Trim)

			Catch
				Exceptions("[PacketSession.mnuStart_Click] " & Err.Description)
				Exit Sub
			End Try

			' A second relay without a first one falls into this branch and is not shown in the
			' message.
			If txtRelayOne.Text = "" Then

				Log("*** Calling " & txtRemoteCallsign.Text & vbCr)

			ElseIf txtRelayOne.Text <> "" And txtRelayTwo.Text = "" Then

				Log("*** Calling " & txtRemoteCallsign.Text & " via " & txtRelayOne.Text & vbCr)

			ElseIf txtRelayOne.Text <> "" And txtRelayTwo.Text <> "" Then

				Log("*** Calling " & txtRemoteCallsign.Text & " via " & txtRelayOne.Text & ", " & txtRelayTwo.Text & vbCr)

			End If

		Else

			objPacketKISS = New PacketKISS

			If objPacketKISS.Open(strPacketTNCSerialPort, intPacketSerialPortBaud) = False Then

				quePacketTNCEvents.Enqueue("*** The packet TNC failed to open - see the Exceptions log" & vbCr)

				Exceptions("[PacketSession.mnuStart_Click] " & objPacketKISS.ErrorDescription)

				Exit Sub

			End If

			Try

				If strMyShortenedCallsign <> "" Then

					Log("*** Starting packet connection using shortened call sign " & strMyShortenedCallsign & vbCr)

				End If

				objPacketKISS.Connect(txtRemoteCallsign.Text.Trim, txtRelayOne.Text.Trim, txtRelayTwo.Text.Trim)

			Catch
				Exceptions("[PacketSession.mnuStart_Click] " & Err.Description)
				Exit Sub
			End Try

		End If

		' This is reached only when Connect raised no error.
		mnuStart.Enabled = False
		mnuStop.Enabled = True

	End Sub

	''' <summary>
	''' Only asks the driver to disconnect; menu state and driver cleanup wait for the "***
	''' Disconnected" event in the timer.
	''' </summary>
	Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStop.Click

		Try

			If objPacketHost IsNot Nothing Then objPacketHost.Disconnect()
			If objPacketKISS IsNot Nothing Then objPacketKISS.Disconnect()

		Catch
			Exceptions("[PacketSession.mnuStopClick] Err: " & Err.Description)
		End Try

	End Sub

	''' <summary>
	''' Reads and discards pending KISS data until the driver returns Nothing and then disconnects
	''' it; the host driver is aborted instead.
	''' </summary>
	Private Sub OnB2Abort() Handles objB2Protocol.B2Abort

		If objPacketKISS IsNot Nothing Then

			Do While objPacketKISS.DataReceived IsNot Nothing

				objPacketKISS.DataReceived()

			Loop

			objPacketKISS.Disconnect()
			objPacketKISS.Disconnect()

		End If

		If objPacketHost IsNot Nothing Then

			objPacketHost.Abort()

		End If

	End Sub
	''' <summary>
	''' Forwards outgoing bytes to whichever driver exists and refreshes the activity time so the
	''' idle check does not fire during a long send.
	''' </summary>
	Private Sub OnB2DataToSend(ByVal bytData() As Byte) Handles objB2Protocol.B2DataToSend

		If objPacketHost IsNot Nothing Then objPacketHost.PacketDataToSend(bytData)
		If objPacketKISS IsNot Nothing Then objPacketKISS.DataToSend(bytData)

		If blnSuppressEcho = False Then

			Log("   " & GetString(bytData, 0, -1))

		End If

		dttActivity = Now

	End Sub

	Private Sub OnB2Disconnect(Optional ByVal Delay As Integer = 0, Optional ByVal Break As Boolean = False) Handles objB2Protocol.B2Disconnect

		' Only schedules the disconnect; the timer acts on the first tick after the deadline, so a
		' delay of 0 means the next tick.
		dttDisconnect = Now.AddSeconds(Delay)

	End Sub
	Private Sub OnB2Log(ByVal strText As String) Handles objB2Protocol.B2Log

		Log(strText)

	End Sub

	Private Sub OnB2SendingBinary(ByVal blnValue As Boolean) Handles objB2Protocol.B2SendingBinary

		blnSuppressEcho = blnValue

	End Sub

	''' <summary>
	''' The static flag limits the TNC initialization to the first activation; later activations
	''' return at once.
	''' </summary>
	Private Sub PacketSession_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

		Application.DoEvents()

		Static blnAccessed As Boolean

		If blnAccessed = True Then

			Exit Sub

		Else

			blnAccessed = True

		End If

		' Host-mode TNCs must initialize before Start is enabled; a failure leaves Start off for
		' the life of the form.
		If strPacketTNCType.StartsWith("AEA/Timewave") Then

			Log("*** Initializing the " & strPacketTNCModel & " TNC" & vbCr)

			Dim objInitializer As New PacketHostInitializer

			If objInitializer.InitializeTNC Then

				blnNoTNC = False
				mnuStart.Enabled = True

				Log("*** Initialization complete" & vbCr)


			Else

				blnNoTNC = True
				mnuStart.Enabled = False

				Log("*** Initialization failed" & vbCr)

				Exceptions("[PacketSession.PacketSession_Activated] " & objInitializer.ErrorDescription)

			End If

			objInitializer.Close()

		Else

			mnuStart.Enabled = True

		End If

	End Sub
	Private Sub PacketSession_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

		If objPacketHost IsNot Nothing Then objPacketHost.Close()
		If objPacketKISS IsNot Nothing Then objPacketKISS.Close()

		' The callsigns are saved on every close, but the form bounds reach the INI file only in
		' the Normal window state, so minimized or maximized sizes are not persisted.
		objINIFile.WriteString("Packet SELSALOR", "Remote Callsign", txtRemoteCallsign.Text.Trim)
		objINIFile.WriteString("Packet SELSALOR", "Relay One", txtRelayOne.Text.Trim)
		objINIFile.WriteString("Packet SELSALOR", "Relay Two", txtRelayTwo.Text.Trim)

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

	Private Sub PacketSession_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

		' Disabling both menu items stops a new start or stop while the form is closing.
		Me.Cursor = Cursors.WaitCursor

		mnuStart.Enabled = False
		mnuStop.Enabled = False

	End Sub
	Private Sub PacketSession_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

		blnActive = True

		mnuStart.Enabled = False
		mnuStop.Enabled = False

		Me.Top = intSessionTop
		Me.Left = intSessionLeft
		Me.Width = intSessionWidth
		Me.Height = intSessionHeight

		txtRemoteCallsign.Text = objINIFile.GetString("Packet SELSALOR", "Remote Callsign", "")
		txtRelayOne.Text = objINIFile.GetString("Packet SELSALOR", "Relay One", "")
		txtRelayTwo.Text = objINIFile.GetString("Packet SELSALOR", "Relay Two", "")

		strPacketTNCType = objINIFile.GetString("Packet TNC", "Packet TNC", "")
		strPacketTNCModel = objINIFile.GetString("Packet TNC", "Packet TNC Model", "")
		strPacketTNCSerialPort = objINIFile.GetString("Packet TNC", "Packet Serial Port", "")

		intPacketAirDataRate = objINIFile.GetInteger("Packet TNC", "Air Data Rate", 1200)
		intPacketMaxFrames = objINIFile.GetInteger("Packet TNC", "Max Frames", 4)
		intPacketMaxFrameSize = objINIFile.GetInteger("Packet TNC", "Max Frame Size", 128)
		intPacketMaxRetries = objINIFile.GetInteger("Packet TNC", "Max Retries", 10)
		intPacketPersistance = objINIFile.GetInteger("Packet TNC", "Persistance", 64)
		intPacketSerialPortBaud = objINIFile.GetInteger("Packet TNC", "Serial Port Baud", 9600)
		intPacketSlotTime = objINIFile.GetInteger("Packet TNC", "Slot Time", 30)
		intPacketTXDelay = objINIFile.GetInteger("Packet TNC", "TX Delay", 300)

		' The same prefix test is used in Activated, so driver choice and TNC initialization
		' always agree.
		If strPacketTNCType.StartsWith("AEA/Timewave") Then blnUseHostMode = True

		objB2Protocol = New B2Protocol

		lblStatus.Text = ""

	End Sub

	Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick

		' Stopped while working and restarted at the end, so ticks do not overlap a long pass.
		tmrPoll.Stop()

		While quePacketTNCEvents.Count > 0

			Dim strItem As String = quePacketTNCEvents.Dequeue.ToString

			If strItem.StartsWith("*** Connected to ") Then

				dttActivity = Now

				mnuStart.Enabled = False
				mnuStop.Enabled = True

				' The text after the prefix, trimmed, is the remote call, e.g. "*** Connected to
				' X1YZ" & vbCr gives "X1YZ".
				objB2Protocol.B2OnConnected(strItem.Replace("*** Connected to ", "").Trim, False)

			ElseIf strItem.StartsWith("*** Disconnected") Then

				' Start comes back unless initialization failed, and both drivers are dropped so
				' the next Start opens a fresh one.
				mnuStart.Enabled = Not blnNoTNC
				mnuStop.Enabled = False

				objB2Protocol.B2OnDisconnected()

				If objPacketKISS IsNot Nothing Then objPacketKISS.Close()
				objPacketKISS = Nothing

				If objPacketHost IsNot Nothing Then objPacketHost.Close()
				objPacketHost = Nothing

			End If

			' Every event is logged, whether or not it was recognized above.
			Log(strItem)

		End While

		While quePacketTNCStatus.Count > 0

			' Only the last queued status stays visible in the label.
			lblStatus.Text = quePacketTNCStatus.Dequeue.ToString

		End While

		If dttDisconnect < Now Then

			blnRefreshRequest = True
			' Moving the deadline 10 seconds ahead makes the forced disconnect repeat every 10
			' seconds rather than on each tick.
			dttDisconnect = Now.AddSeconds(10)

			If objPacketHost IsNot Nothing Then objPacketHost.Disconnect()
			If objPacketKISS IsNot Nothing Then objPacketKISS.Disconnect()

		End If

		Dim bytIncomingData() As Byte

		' At most one chunk of received data is handed to the B2 protocol per tick.
		If objPacketKISS IsNot Nothing Then bytIncomingData = objPacketKISS.DataReceived
		If objPacketHost IsNot Nothing Then bytIncomingData = objPacketHost.PacketDataReceived

		If bytIncomingData IsNot Nothing Then

			objB2Protocol.B2DataReceived(bytIncomingData)

			dttActivity = Now

		End If

		' A disabled Start means a call or session is active; with no activity since minute 0, the
		' first tick after minute 5 disables Stop and disconnects.
		If mnuStart.Enabled = False Then

			If dttActivity.AddMinutes(5) < Now Then

				mnuStop.Enabled = False

				If objPacketHost IsNot Nothing Then objPacketHost.Disconnect()
				If objPacketKISS IsNot Nothing Then objPacketKISS.Disconnect()

			End If

		End If

		tmrPoll.Start()

	End Sub

	Private Sub txtRemoteCallsign_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemoteCallsign.Leave

		' Removes a "-0" suffix, so "X1YZ-0" is stored as "X1YZ".
		txtRemoteCallsign.Text = txtRemoteCallsign.Text.Trim.Replace("-0", "")

	End Sub

End Class

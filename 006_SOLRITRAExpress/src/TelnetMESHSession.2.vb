' Runs a form that links to a favorite telnet post office server. Connect opens the TCP port and
' pumps events until the connected handler marks the link ready. The data-in handler only queues
' received bytes; tmrPoll takes them off the queue on the form's thread, answers the callsign and
' password prompts, and then passes everything else to the B2Protocol object. Outbound protocol
' bytes come back through its events to DataToSend. tmrPoll also runs the autoconnect countdown
' and the inactivity timeout. Option Compare Text makes every = and <> string comparison here
' case-insensitive.
Option Compare Text

Imports nsoftware.IPWorks

Public Class TelnetMESHSession

  Implements Session

  ''' <summary>
  ''' Login stages of the link. Connect moves to Connecting, the connected handler to Callsign, and
  ''' tmrPoll walks through Password to Accepted.
  ''' </summary>
  Private Enum ELinkStates
    Undefined
    Initialized
    Connecting
    Callsign
    Password
    Accepted
    Commands
    Disconnecting
    Disconnected
    IncomingCallsign
  End Enum

  Private WithEvents objB2Protocol As B2Protocol
  ''' <summary>
  ''' A synchronized queue, because the TCP data-in handler adds to it and tmrPoll removes from it.
  ''' It starts with room for 32000 chunks and doubles its capacity when it grows.
  ''' </summary>
  Private queDataInput As Queue = Queue.Synchronized(New Queue(32 * 1000, 2))
  Private enmState As ELinkStates = ELinkStates.Undefined
  Private blnActive As Boolean
  Private blnFormClosing As Boolean = False
  Private blnConnected As Boolean
  Private blnSuppressEcho As Boolean
  Private intCheckSum As Integer
  Private intInboundMessageCount As Integer
  Private intInboundProposalIndex As Integer
  Private intProposed As Integer
  ''' <summary>
  ''' Autoconnect countdown, lowered once every tenth poll tick. A value of -1 keeps the zero check
  ''' in tmrPoll from firing until the count is reloaded from intAutoConnectInitCount.
  ''' </summary>
  Private intAutoConnectCount As Integer = -1
  Private intAutoConnectInitCount As Integer = -1
  Private intConnectTries As Integer = 0
  ''' <summary>
  ''' Counts tmrPoll ticks without progress during login or transfer. It is compared with a tick
  ''' limit, not with seconds.
  ''' </summary>
  Private intTimeout As Integer = 0
  Private intRemotePort As Integer = 8772
  Private intMsgTransmitBytesStart As Integer
  Private intMsgTransmitBytes As Integer
  Private intMsgReceiveBytesStart As Integer
  Private intMsgReceiveBytes As Integer
  Private enmMsgTransferState As MsgTransferState
  Private blnBinaryTransfer As Boolean
  Private strRemoteHostCity As String
  Private strRemoteHost As String
  Private strRemoteHostName As String
  Private strAutoConnect As String = ""
  Private dicFavorites As New SortedDictionary(Of String, TelnetStationClass)
  Private objCurrentStation As TelnetStationClass

  Public Event UpdateProgress()

  Private Sub TelnetMESHSession_Load(sender As Object, e As EventArgs) Handles Me.Load
    If objMain Is Nothing Or objINIFile Is Nothing Then Exit Sub
    CheckForIllegalCrossThreadCalls = False
    blnActive = True
    blnFormClosing = False

    strAutoConnectTelnetMESH = objINIFile.GetString("Telnet PostOffice", "AutoConnect", "Disabled")

    SetSessionWindow(Me, "Telnet MESH", 755, 400)
    SetTextFontAndColors(txtTelnetSession, True)

    enmState = ELinkStates.Undefined
    tmrStartup.Enabled = True  ' this starts the process
  End Sub

  Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
    tmrStartup.Enabled = False
    ' The static flag makes the setup below run once, even if the timer is enabled again later.
    Static blnStartupDone As Boolean = False
    If blnStartupDone = False Then
      blnStartupDone = True
      mnuMESHcontrol.Enabled = True
      ' Favorites are loaded before the B2Protocol object exists and before tmrPoll starts, so the
      ' poll loop never sees a null protocol once it runs.
      dicFavorites = GetFavoriteStations(TelnetStationType.PostOffice, "Telnet PostOffice Favorites.dat", strSOLRITRARelayPort)
      SetupFavoriteStations()
      objB2Protocol = New B2Protocol(B2Protocol.B2SessionType.MESH, False)
      objB2Protocol.B2PeerToPeer = False
      mnuStart.Enabled = True
      tmrPoll.Start()
      Log("*** Ready" & vbCr)
    End If
  End Sub

  Private Sub TelnetMESHSession_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    ' this event fires whenever the Telnet MESHSession  is the front most window
  End Sub

  ''' <summary>
  ''' Handles the same B2TransferBinary event as OnB2SendingBinary, so blnBinaryTransfer and
  ''' blnSuppressEcho always take the same value.
  ''' </summary>
  Private Sub OnB2TransferBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
    blnBinaryTransfer = blnValue
  End Sub


  ''' <summary>
  ''' Looks up the typed or chosen combo text as a favorites key. It returns Nothing for empty text
  ''' or for a name that is not saved, so callers must check the result.
  ''' </summary>
  Private Function GetSelectedStation() As TelnetStationClass

    Dim strStation As String = cmbStationList.Text.Trim

    If strStation = "" Then
      Return Nothing
    ElseIf dicFavorites.ContainsKey(strStation) Then
      Return dicFavorites(strStation)
    Else
      Return Nothing
    End If

  End Function

  Private Sub SetupFavoriteStations()

    ' Get the last selected station.
    Dim strLastStation As String = objINIFile.GetString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", "")

    ' Add the favorites to the dropdown menu.
    Dim intSelected As Integer = 0
    cmbStationList.Items.Clear()
    Dim intPos As Integer = 0
    ' SortedDictionary enumerates in key order, the same order the items are added, so intPos
    ' equals the combo index. If the last favorite is not found, the first entry is selected.
    For Each objKVP As KeyValuePair(Of String, TelnetStationClass) In dicFavorites
      cmbStationList.Items.Add(objKVP.Key)
      If objKVP.Key = strLastStation Then intSelected = intPos
      intPos += 1
    Next

    ' Setting SelectedIndex raises TextChanged, which writes the selection back to the INI file.
    If dicFavorites.Count > 0 Then cmbStationList.SelectedIndex = intSelected  ' this chooses and displays one menu item

  End Sub

#Region "Connection"

  Private Function Connect() As Boolean

    mnuStart.Enabled = False
    intTimeout = 0

    ' Removes the handlers from the previous port before disposing it, so a late event from the
    ' old connection cannot change the state of the new one.
    If objTCPPort IsNot Nothing Then
      If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
      RemoveHandler objTCPPort.OnConnected, AddressOf OnConnected
      RemoveHandler objTCPPort.OnDataIn, AddressOf OnDataIn
      RemoveHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
      RemoveHandler objTCPPort.OnError, AddressOf OnError
      Try
        objTCPPort.Dispose()
      Catch
      End Try
      objTCPPort = Nothing
    End If

    objCurrentStation = GetSelectedStation()
    If objCurrentStation Is Nothing Then
      MsgBox("You must select a server to connect to.", MsgBoxStyle.Exclamation)
      mnuStart.Enabled = True
      Return False
    End If

    Log("*** Connecting to network post office " & objCurrentStation.strCallsign & " at " & objCurrentStation.strIPaddress & " port " & objCurrentStation.strPort & vbCr)
    txtTelnetSession.Refresh()
    Application.DoEvents()

    ' Resets the protocol session and names the current server before any bytes arrive, so the
    ' first prompt is handled against the new station.
    objB2Protocol.ResetSession()
    objB2Protocol.SetCurrentMessageServer(objCurrentStation.strCallsign)
    objB2Protocol.SetCurrentDownloadServer("Post-office:" & objCurrentStation.strCallsign)

    strRemoteHostName = objCurrentStation.strCallsign
    ' Cuts the host name at the first space, or at the first dot if there is none, and upper-cases
    ' it. For example, "abc1 hub" gives "ABC1" and "abc1.net" gives "ABC1". A separator at
    ' position 0 leaves the name unchanged.
    Dim intPos As Integer = strRemoteHostName.IndexOf(" ")
    If intPos < 0 Then intPos = strRemoteHostName.IndexOf(".")
    If intPos > 0 Then strRemoteHostName = strRemoteHostName.Substring(0, intPos).Trim.ToUpper

    strRemoteHost = objCurrentStation.strIPaddress
    strRemoteHostCity = objCurrentStation.strCallsign & " at " & objCurrentStation.strIPaddress & " port " & objCurrentStation.strPort
    intRemotePort = Convert.ToInt32(objCurrentStation.strPort)

    objTCPPort = New Ipport
    objTCPPort.Timeout = 30
    objTCPPort.Linger = True
    If strLocalIPAddress <> "Default" Then objTCPPort.LocalHost = strLocalIPAddress

    AddHandler objTCPPort.OnConnected, AddressOf OnConnected
    AddHandler objTCPPort.OnDataIn, AddressOf OnDataIn
    AddHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
    AddHandler objTCPPort.OnError, AddressOf OnError

    ' The state must be Connecting before Connect is called, because OnConnected changes it to
    ' Callsign and the wait loop below watches for that change.
    enmState = ELinkStates.Connecting
    objTCPPort.Linger = True
    Dim dtmStartTime As DateTime = Now
    intTimeout = 0
    Try
      objTCPPort.Connect(strRemoteHost, intRemotePort)
    Catch
      Log("*** " & Err.Description & vbCr)
      enmState = ELinkStates.Undefined
      mnuStart.Enabled = True
      Return False
    End Try

    intTimeout = 0
    ' Waits up to 30 seconds, sleeping 100 ms and pumping both the port's events and the form's
    ' events, until a handler moves the state away from Connecting. Only the Callsign state counts
    ' as success.
    While Now.Subtract(dtmStartTime).TotalSeconds < 30 And enmState = ELinkStates.Connecting
      Threading.Thread.Sleep(100)
      objTCPPort.DoEvents()
      Application.DoEvents()
    End While
    If enmState = ELinkStates.Callsign Then
      Log("*** Connected to " & strRemoteHostCity & " at " & TimeStampText(True) & vbCr)
      intTimeout = 0
      mnuStop.Enabled = True
      Return True
    End If

    objTCPPort.Linger = False
    If objTCPPort IsNot Nothing Then objTCPPort.Connected = False

    Log("*** No Connection to any telnet server" & vbCr)
    enmState = ELinkStates.Undefined
    objTCPPort.Linger = False
    If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
    mnuStart.Enabled = True
    Return False

  End Function

  ''' <summary>
  ''' Adds the length to the transmit byte count, then hands the whole array to the port.
  ''' </summary>
  Private Sub DataToSend(bytOutput() As Byte)

    On Error GoTo ErrorHandler
    intMsgTransmitBytes += bytOutput.Length
    objTCPPort.DataToSendB = bytOutput
    Exit Sub

' On an "Operation would block" error, the bytes the port has already accepted are dropped and the
' rest is resent after a one-second pause, with at most 20 retries. For example, if 400 of 1000
' bytes were sent, a 600-byte array is built from index 400. Resume repeats only the send line, so
' the byte count is not added twice.
ErrorHandler:
    Dim intTrys As Integer
    Dim intBytesSent As Integer
    If intTrys < 20 And Err.Description.StartsWith("Operation would block") Then
      intBytesSent = objTCPPort.BytesSent
      If intBytesSent > 0 Then
        Dim bytNew(0 To bytOutput.Length - (intBytesSent + 1)) As Byte
        Array.Copy(bytOutput, intBytesSent, bytNew, 0, bytNew.Length)
        bytOutput = bytNew
      End If
      Threading.Thread.Sleep(1000)
      Application.DoEvents()
      intTrys += 1
      Resume
    End If

  End Sub

  ''' <summary>
  ''' Only marks the link as Disconnecting and arms tmrDisconnect. The port is closed later, when
  ''' the timer ticks.
  ''' </summary>
  Private Sub Disconnect(Optional intInterval As Integer = 5000)

    enmState = ELinkStates.Disconnecting
    tmrDisconnect.Interval = intInterval
    tmrDisconnect.Start()

  End Sub


#End Region

#Region "Logging"

  ''' <summary>
  ''' Converts bare CRs to CRLF so the text box shows line breaks, and sends the raw entry to the
  ''' events log with a "TLN " prefix. Nothing is logged once the form is closing.
  ''' </summary>
  Private Sub Log(strEntry As String)
    If strEntry Is Nothing Or blnFormClosing Then Exit Sub
    Try
      txtTelnetSession.AppendText(strEntry.Replace(vbCr, vbCrLf))
      EventsLog("TLN " & strEntry, True)
    Catch
    End Try
  End Sub

#End Region

#Region "Menu"

  Private Sub mnuClose_Click(sender As Object, e As EventArgs) Handles mnuClose.Click
    Me.Close()
  End Sub

  Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuSetup.Click
    Dim objSetupForm As New TelnetMESHSetup
    If objSetupForm.ShowDialog = Windows.Forms.DialogResult.OK Then
      ' A changed setup restarts the whole session.
      RestartSession(True)
    End If
  End Sub

  Private Sub mnuStart_Click(sender As Object, e As EventArgs) Handles mnuStart.Click
    EventsLog("", True)
    tmrDisconnect.Stop()
    txtTelnetSession.Clear()
    Connect()
  End Sub

  Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
    ' Clearing Connected closes the socket. The cleanup happens in the disconnected handler,
    ' through ProcessDisconnected.
    If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
  End Sub

  Private Sub mnuAddStation_Click(sender As Object, e As EventArgs) Handles mnuAddStation.Click

    Dim objAddForm As New DialogAddTelnetStation(True)
    If objAddForm.ShowDialog = DialogResult.OK Then

      ' If the user saved it, add it to the favorites.
      Dim objStation As TelnetStationClass = objAddForm.GetStation
      AddStation(objStation)

      ' Save the favorites and add to the dropdown.
      StoreFavoriteStations(dicFavorites, "Telnet PostOffice Favorites.dat")
      ' Remembers the new station as the last favorite, so SetupFavoriteStations selects it when
      ' it rebuilds the list.
      objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", objStation.strCallsign)

      LoadMailServerList()
      SetupFavoriteStations()

    End If

  End Sub

  ''' <summary>
  ''' When the callsign already exists, the saved object is updated field by field and keeps its
  ''' key. Otherwise the given object itself is stored under its callsign.
  ''' </summary>
  Private Sub AddStation(objStation As TelnetStationClass)

    ' Handle the case where the server is already saved.
    If dicFavorites.ContainsKey(objStation.strCallsign) Then
      dicFavorites(objStation.strCallsign).strPassword = objStation.strPassword
      dicFavorites(objStation.strCallsign).strIPaddress = objStation.strIPaddress
      dicFavorites(objStation.strCallsign).strPort = objStation.strPort
      dicFavorites(objStation.strCallsign).intAutoMonitorTime = objStation.intAutoMonitorTime
      dicFavorites(objStation.strCallsign).blnAutoSendMessages = objStation.blnAutoSendMessages
      dicFavorites(objStation.strCallsign).enmStationType = objStation.enmStationType
      Exit Sub
    End If

    ' The station did not exist, add a new one.
    dicFavorites.Add(objStation.strCallsign, objStation)

  End Sub

  Private Sub mnuRemoveStation_Click(sender As Object, e As EventArgs) Handles mnuRemoveStation.Click

    Dim strStation As String = cmbStationList.Text.Trim
    If strStation = "" Then Exit Sub
    Dim result = MsgBox("Remove entry for " & strStation, MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
    ' Yes and OK are both treated as confirmation.
    If result = MsgBoxResult.Yes Or result = MsgBoxResult.Ok Then
      Try
        dicFavorites.Remove(strStation)
      Catch ex As Exception

      End Try

      ' Save the favorites and add to the dropdown.
      StoreFavoriteStations(dicFavorites, "Telnet PostOffice Favorites.dat")
      objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", "")

      LoadMailServerList()
      SetupFavoriteStations()
    End If

  End Sub

  Private Sub mnuEditStation_Click(sender As Object, e As EventArgs) Handles mnuEditStation.Click
    Dim objStation As TelnetStationClass = GetSelectedStation()
    If objStation Is Nothing Then Exit Sub
    Dim objAddForm As New DialogAddTelnetStation(True)
    objAddForm.SetStation(objStation)
    If objAddForm.ShowDialog = DialogResult.OK Then

      ' If the user saved it, add it to the favorites.
      Dim objNewStation As TelnetStationClass = objAddForm.GetStation
      If objNewStation Is Nothing Then Exit Sub
      ' A renamed station would otherwise stay under its old key, and AddStation would add a
      ' second entry.
      If objNewStation.strCallsign <> objStation.strCallsign Then dicFavorites.Remove(objStation.strCallsign)
      AddStation(objNewStation)

      ' Save the favorites and add to the dropdown.
      StoreFavoriteStations(dicFavorites, "Telnet PostOffice Favorites.dat")
      objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", objNewStation.strCallsign)

      LoadMailServerList()
      SetupFavoriteStations()

    End If
  End Sub

#End Region

#Region "Receive Protocol"

  ''' <summary>
  ''' The timer is stopped for the whole pass and restarted at the end, so passes never overlap,
  ''' even while Connect pumps events.
  ''' </summary>
  Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick

    Static sb As New Text.StringBuilder
    Static intPollCount As Integer = 0
    If Not blnActive Or blnFormClosing Then Exit Sub
    tmrPoll.Stop()

    ' The countdown is lowered on every tenth tick only. For example, with a count of 3,
    ' connecting starts after about 30 more ticks.
    If intPollCount Mod 10 = 0 Then
      If intAutoConnectCount > 0 Then intAutoConnectCount -= 1
    End If
    intPollCount += 1

    ' Compares the current autoconnect setting with the copy taken at the last change, and
    ' reparses it only when it differs. The countdown then restarts from the new value.
    If strAutoConnectTelnetMESH <> strAutoConnect Then
      Try
        strAutoConnect = strAutoConnectTelnetMESH
        intAutoConnectInitCount = ParseInterval(strAutoConnect)
        Dim strIt As String = "Time to next Autoconnect = " & FormatInterval(intAutoConnectInitCount, False)
        tsAutoconnect.Text = strIt
        intAutoConnectCount = intAutoConnectInitCount
      Catch ex As Exception
        Exceptions("TelnetMESHSession.tmrPoll_Tick Autoconnect value change exception: " & Err.Description, True)
      End Try
    End If

    ' While connected, the countdown is held at its start value, so it begins again in full after
    ' a disconnect.
    If blnConnected Then
      mnuStop.Enabled = True
      mnuStart.Enabled = False
      intAutoConnectCount = intAutoConnectInitCount
    Else
      mnuStop.Enabled = False
      If mnuStart.Enabled Then
        Try
          If intAutoConnectCount > 0 Then tsAutoconnect.Text = "Time to next Autoconnect = " & FormatInterval(intAutoConnectCount, False)
          ' Fires only when autoconnect is configured and the count has reached zero. A failed
          ' connect reloads the count, so another attempt follows after a full interval.
          If intAutoConnectInitCount > 0 And intAutoConnectCount = 0 Then
            tsAutoconnect.Text = "Time to next Autoconnect = 0:00"
            intAutoConnectCount = -1
            EventsLog("", True)
            tmrDisconnect.Stop()
            txtTelnetSession.Clear()
            If Not Connect() Then intAutoConnectCount = intAutoConnectInitCount
            tmrPoll.Start()
            Exit Sub
          End If
        Catch ex As Exception
          Exceptions("TelnetMESHSession.tmrPoll_Tick Update countdown time exception: " & Err.Description, True)
        End Try
      End If
    End If

    If objB2Protocol IsNot Nothing Then
      ' When the protocol disables the connection timeout, the counter is reset on each tick, so
      ' it can never reach the limit.
      If Not objB2Protocol.EnableConnectionTimeout() Then intTimeout = 0
    End If

    Try
      Select Case enmState
        ' The timeout counts only in the login and transfer states.
        Case ELinkStates.Undefined, ELinkStates.Commands, ELinkStates.Disconnecting, ELinkStates.Disconnected, ELinkStates.Disconnecting
        Case Else
          intTimeout += 1
          Dim intLimit As Integer = 400
          ' The limit is 400 ticks during login and 18000 ticks once the link is Accepted.
          If enmState = ELinkStates.Accepted Then intLimit = 300 * 60
          If intTimeout > intLimit Then
            intTimeout = 0
            Log("*** No connection to Post Office Server (" & strRemoteHost & " port " & intRemotePort.ToString & ") at " & Format(Date.UtcNow, "yyyy\/MM\/dd HH\:mm UTC") & vbCr)
            ' The port is disposed and cleared here, and ProcessDisconnected is called directly,
            ' because the disconnected event cannot be relied on after disposal.
            objTCPPort.Connected = False
            Try
              objTCPPort.Dispose()
            Catch
            End Try
            objTCPPort = Nothing
            ProcessDisconnected()
          End If
      End Select
    Catch ex As Exception
      Exceptions("TelnetMESHSession.tmrPoll_Tick Check timeout exception: " & Err.Description, True)
    End Try

    Try
      Dim bytGet() As Byte
      While queDataInput.Count > 0
        Try
          bytGet = queDataInput.Dequeue
        Catch
          Exit While
        End Try

        Dim strPayload As String = ByteArrayToString(bytGet)
        ' A callsign prompt that arrives while the password is expected sends the state back to
        ' Callsign, so the callsign is sent again.
        If enmState = ELinkStates.Password Then
          If strPayload.ToUpper.Contains("CALLSIGN :") Then
            enmState = ELinkStates.Callsign
          End If
        End If

        Select Case enmState
          Case ELinkStates.Callsign
            ' Chunks without a colon are skipped until a prompt arrives. Both login steps treat a
            ' colon as the sign of a prompt.
            If GetString(bytGet, 0, -1).IndexOf(":") = -1 Then Continue While
            ' Radio-only sessions log in with the base callsign plus "-T".
            If blnRadioOnlySession Then
              DataToSend(GetBytes(GetBaseCallsign(strMyCallsign) & "-T" & vbCr))
            Else
              DataToSend(GetBytes(strMyCallsign & vbCr))
            End If
            enmState = ELinkStates.Password

          Case ELinkStates.Password
            If GetString(bytGet, 0, -1).IndexOf(":") = -1 Then Continue While
            DataToSend(GetBytes("CMSTelnet" & vbCr))
            enmState = ELinkStates.Accepted
            ' After the password is sent, the protocol is told the link is up, with a fixed name
            ' as the remote station and False for the incoming flag.
            objB2Protocol.B2OnConnected("SELSALOR", False)

          Case ELinkStates.IncomingCallsign
            ' In this state the whole chunk is taken as the remote callsign, and the protocol is
            ' started with True for the incoming flag.
            Dim strTemp As String = GetString(bytGet, 0, -1) ' get incoming connection's callsign
            objB2Protocol.B2OnConnected(strTemp, True)

          Case Else
            ' Once logged in, every chunk is counted and handed to the protocol unchanged.
            intMsgReceiveBytes += bytGet.Length
            objB2Protocol.B2DataReceived(bytGet)
        End Select
      End While

    Catch ex As Exception
      Exceptions("TelnetMESHSession.tmrPoll_Tick process pending input exception: " & Err.Description, True)
    End Try

    tmrPoll.Start()

  End Sub

  ''' <summary>
  ''' Calling Disconnect here arms the timer again, so the port is closed every 5 seconds until
  ''' mnuStart or form closing stops the timer.
  ''' </summary>
  Private Sub tmrDisconnect_Tick(sender As Object, e As EventArgs) Handles tmrDisconnect.Tick

    tmrDisconnect.Stop()
    Disconnect(5000)
    If objTCPPort IsNot Nothing Then objTCPPort.Connected = False

  End Sub

#End Region

#Region "Session Implementation Methods"

  Function Active() As Boolean Implements Session.Active
    Return blnActive
  End Function

  Public Sub CenterFrequency(strCenterFrequency As String) Implements Session.CenterFrequency
  End Sub

  Sub CloseSession() Implements Session.CloseSession
    Me.Close()
  End Sub

  ''' <summary>
  ''' Reports a connection as in progress whenever the Stop menu is enabled.
  ''' </summary>
  Public Function ConnectionInProgress() As Boolean Implements Session.ConnectionInProgress
    Return mnuStop.Enabled
  End Function

  ''' <summary>
  ''' Returns Nothing, because no statement sets a result.
  ''' </summary>
  Public Function Radio() As Radio Implements Session.Radio
  End Function

  Public Sub RemoteCallsign(strCallsign As String) Implements Session.RemoteCallsign
  End Sub

  Public Sub ShowSession() Implements Session.ShowSession
    DialogForeground(Me)
  End Sub

  ''' <summary>
  ''' Always returns False, because no statement sets a result.
  ''' </summary>
  Public Function TNCCommandToSend(strCommand As String) As Boolean Implements Session.TNCCommandToSend
  End Function

  ''' <summary>
  ''' Starts a connection through the Start menu handler, and only when Start is enabled. It returns
  ''' whether the click was made.
  ''' </summary>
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

#End Region

#Region "Control events"

  Private Sub cmbStationList_TextChanged(sender As Object, e As EventArgs) Handles cmbStationList.TextChanged
    ' Runs on every text change, including typed text, so the INI file always holds the current
    ' combo text.
    objINIFile.WriteString(CallsignAndQualifier(), "Telnet PostOffice LastFavorite", cmbStationList.Text.Trim)
  End Sub

#End Region

#Region "B2Protocol Events"

  Private Sub OnB2Abort() Handles objB2Protocol.B2Abort
    objTCPPort.Disconnect()
  End Sub

  ''' <summary>
  ''' Outbound protocol data is echoed to the log unless a binary transfer is marked.
  ''' </summary>
  Private Sub OnB2DataToSend(bytData() As Byte) Handles objB2Protocol.B2DataToSend
    DataToSend(bytData)
    If blnSuppressEcho = False Then
      Log("   " & GetString(bytData, 0, -1))
    End If
  End Sub

  Private Sub OnB2Disconnect() Handles objB2Protocol.B2Disconnect
    If objTCPPort IsNot Nothing Then objTCPPort.Disconnect()
  End Sub

  Private Sub OnB2FQ() Handles objB2Protocol.B2FQ
  End Sub

  ''' <summary>
  ''' Feeds the text back into the protocol as if it had come from the remote station.
  ''' </summary>
  Private Sub B2TextInput(strText As String) Handles objB2Protocol.B2TextInput
    objB2Protocol.B2DataReceived(GetBytes(strText))
  End Sub

  Private Sub OnB2Log(strText As String) Handles objB2Protocol.B2Log
    Log(strText)
  End Sub

  ''' <summary>
  ''' Handles B2TransferBinary, so echo is suppressed while a binary transfer is marked.
  ''' </summary>
  Private Sub OnB2SendingBinary(blnValue As Boolean) Handles objB2Protocol.B2TransferBinary
    blnSuppressEcho = blnValue
  End Sub

#End Region

#Region "TCP Events"

  Private Sub OnConnected(s As Object, e As IpportConnectedEventArgs)

    ' A status code of 0 means success. Moving to Callsign ends Connect's wait loop with success.
    If e.StatusCode = 0 Then
      ' We have connected.
      blnConnected = True
      enmState = ELinkStates.Callsign
    Else
      blnConnected = False
    End If

  End Sub

  Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs)
    ' Runs in the port's event context, so it only queues the bytes. tmrPoll does all the
    ' processing.
    queDataInput.Enqueue(e.TextB)
  End Sub

  Private Sub OnDisconnected(s As Object, e As IpportDisconnectedEventArgs)
    ProcessDisconnected()
  End Sub

  ''' <summary>
  ''' Shared by the disconnected event and the tmrPoll timeout. Enabling Start again allows a manual
  ''' connect or the autoconnect countdown.
  ''' </summary>
  Private Sub ProcessDisconnected()
    blnConnected = False
    enmState = ELinkStates.Disconnected
    blnRefreshRequest = True
    Log("*** Disconnected at " & TimeStampText(True) & vbCr)
    If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
    mnuStart.Enabled = True
    mnuStop.Enabled = False
  End Sub

  Private Sub OnError(s As Object, e As IpportErrorEventArgs)

    ' Errors during this teardown are ignored, so the state still becomes Disconnected.
    Try
      objTCPPort.Linger = False
      objTCPPort.Disconnect()
      If objB2Protocol IsNot Nothing Then objB2Protocol.B2OnDisconnected()
    Catch
    End Try
    enmState = ELinkStates.Disconnected

  End Sub

#End Region

#Region "Form events"

  Private Sub TelnetMESHSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    ' Closing is refused while a connection is up, so the user must stop it first.
    If blnConnected Then
      e.Cancel = True
    Else
      blnFormClosing = True
      If objTCPPort IsNot Nothing Then objTCPPort.Connected = False
      strCurrentSession = ""
      objMain.lblAdvice.Text = ""
      objMain.lblStatus.Text = "No active session."
      MainForeground()
    End If
  End Sub

  Private Sub TelnetMESHSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    tmrDisconnect.Stop()
    tmrPoll.Stop()
    blnFormClosing = True
    If objTCPPort IsNot Nothing Then
      objTCPPort.Linger = False
      objTCPPort.Connected = False
    End If
    ' Saves the window placement only in the normal state, so minimized or maximized sizes are not
    ' stored.
    If WindowState = FormWindowState.Normal Then SaveSessionWindow(Me, "Telnet MESH")
    ' Clearing blnActive makes Active report False and stops any later tmrPoll pass at its first
    ' check.
    blnActive = False
  End Sub

  Private Sub TelnetMESHSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
    CheckShortcut(e.KeyChar)
  End Sub

  Private Sub txtTelnetSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTelnetSession.KeyPress
    CheckShortcut(e.KeyChar)
  End Sub

  Private Sub CheckShortcut(chrIn As Char)
    ' Shortcuts ignore case: O stops, S starts, and X closes the form. Stop and Start act only
    ' when their menus are enabled.
    Select Case Char.ToUpper(chrIn)
      Case "O"c
        If mnuStop.Enabled Then mnuStop_Click(Nothing, Nothing)

      Case "S"c
        If mnuStart.Enabled Then mnuStart_Click(Nothing, Nothing)

      Case "X"c
        Me.Close()
    End Select
  End Sub

#End Region

End Class

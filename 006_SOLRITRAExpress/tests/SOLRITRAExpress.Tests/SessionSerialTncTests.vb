''' <summary>
''' The Pactor, packet and PK-Link session forms, opened as the main window's Start Session does,
''' driving their serial TNCs through the forms' own TNC classes against the serial-TNC stand-in
''' (stubs/SerialTncs), with the message-server stand-in (stubs/MessageServer) behind the radio
''' link, both on free ports of this machine. The SCS PTC is reached over TCP as its setup offers;
''' the packet TNCs (Kantronics, Timewave, the PTC in packet host mode) and the PK-Link through a
''' serial port, a pseudo-terminal that socat links to the stand-in, which Mono opens only with the
''' stand-in's ptylines.so in LD_PRELOAD. Callsign N0CALL in a fresh program folder; the main window
''' is never shown.
''' </summary>
<Collection("Globals")>
Public Class SessionSerialTncTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private ReadOnly intServerPort As Integer = FreePort()
    Private ReadOnly strOutboxId As String
    Private objDialogs As ModalAnswerer

    Public Sub New()
        strFolder = OpenProgramFolder("SessionSerialTnc")
        frmMain = NewSessionMain()
        objDialogs = New ModalAnswerer(Nothing)

        ' The TNC stand-in finds the message server through this setting.
        Environment.SetEnvironmentVariable("TNCHOSTS_SERVER", "127.0.0.1:" & intServerPort.ToString)
        StartStandIn("MessageServer", intServerPort.ToString & " """ & Path.Combine(strFolder, "mailboxes") & """", 0, lstProcesses)

        ' One message waits for N0CALL at the server, in the B2 message form; one waits in the Outbox.
        Directory.CreateDirectory(Path.Combine(strFolder, "mailboxes", "N0CALL"))
        File.WriteAllText(Path.Combine(strFolder, "mailboxes", "N0CALL", "SERIALTNC01.b2f"),
                          "Mid: SERIALTNC01" & vbCrLf & "Date: 2026/12/18 12:00" & vbCrLf & "Type: Private" & vbCrLf & "From: W1AW" & vbCrLf &
                          "To: N0CALL" & vbCrLf & "Subject: From W1AW" & vbCrLf & "Mbo: W1AW" & vbCrLf & "Body: 5" & vbCrLf & vbCrLf & "Hello" & vbCrLf)
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strMyCallsign
            .Source = strMyCallsign
            .Subject = "Over Pactor"
            .Body = "Test body"
            .RoutingFlag = "C"
        End With
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        strOutboxId = objMessage.MessageId
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objDialogs.Dispose()
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    ' Starts the serial-TNC stand-in with one TNC on a free port and waits until it listens.
    Private Function StartSerialTncs(strKind As String) As Integer
        Dim intPort As Integer = FreePort()
        StartStandIn("SerialTncs", strKind & "=" & intPort.ToString, intPort, lstProcesses)
        Return intPort
    End Function

    ' Opens the Pactor session on the PTC stand-in, waits until the TNC is in host mode, and calls W1AW.
    Private Function StartPactorCall() As PactorSELSALORSession
        objINIFile.WriteString("Pactor TNC", "Type", "PTC-IIusb")
        objINIFile.WriteString("Pactor TNC", "Port", "(TCP/IP)")
        objINIFile.WriteString("Pactor TNC", "IP Address", "127.0.0.1")
        objINIFile.WriteString("Pactor TNC", "IP Port", StartSerialTncs("scs").ToString)
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Remote Callsign", "W1AW")
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Center Frequency", "14105.000")
        frmMain.cmbSessionType.Text = "Pactor Tortatra"
        frmMain.StartSession()
        Dim frmSession As PactorSELSALORSession = CType(objSession, PactorSELSALORSession)
        Assert.True(WaitFor(Function() frmSession.txtPactorSession.Text.Contains("*** Ready"), 30), "the TNC was not ready")
        frmSession.mnuStart.PerformClick()
        Return frmSession
    End Function

    ' The main window was never shown; closed, it stays out of the way when a session closes.
    Private Sub CloseSession(frmSession As System.Windows.Forms.Form)
        frmMain.Dispose()
        frmSession.Close()
    End Sub

    ' A pseudo-terminal in the program folder, linked by socat to the address given, set as the
    ' packet TNC's serial port; then the packet session opened.
    Private Function OpenPacketSessionOnPseudoTerminal(strSocatAddress As String, strType As String) As PacketSELSALORSession
        Dim strPort As String = Path.Combine(strFolder, "ttyTNC")
        lstProcesses.Add(System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("socat", "pty,link=" & strPort & ",raw,echo=0 " & strSocatAddress) With {.UseShellExecute = False}))
        Assert.True(WaitFor(Function() File.Exists(strPort), 10), "socat made no pseudo-terminal")
        objINIFile.WriteString("Packet TNC", "Packet TNC", strType)
        objINIFile.WriteString("Packet TNC", "Packet TNC Model", "KPC-3+")
        objINIFile.WriteString("Packet TNC", "Packet Serial Port", strPort)
        objINIFile.WriteString(CallsignAndQualifier(), "Packet SELSALOR Remote Callsign", "W1AW-10")
        frmMain.cmbSessionType.Text = "Packet Tortatra"
        frmMain.StartSession()
        Return CType(objSession, PacketSELSALORSession)
    End Function

    ' A packet call through the TNC stand-in of the kind given.
    Private Sub PacketCallThroughPseudoTerminal(strKind As String, strType As String)
        Dim frmSession As PacketSELSALORSession = OpenPacketSessionOnPseudoTerminal("tcp:127.0.0.1:" & StartSerialTncs(strKind).ToString, strType)
        Try
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the TNC was not ready")
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("SERIALTNC01", "Inbox"), 60), "no message received")
            Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strOutboxId & ".b2f")), "no message sent")
            Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the link did not end")
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PacketCallExchangesMessagesThroughTheKantronicsTnc()
        PacketCallThroughPseudoTerminal("kantronics", "Kantronics")
    End Sub

    <Fact>
    Public Sub PacketTncThatDoesNotAnswerLeavesStartOff()
        ' The pseudo-terminal leads to a port that only listens: nothing answers the TNC's commands.
        Dim frmSession As PacketSELSALORSession = OpenPacketSessionOnPseudoTerminal("tcp-listen:" & FreePort().ToString & ",bind=127.0.0.1", "Kantronics")
        Try
            Assert.True(WaitFor(Function() frmSession.txtPacketSession.Text.Contains("*** Initialization failed - Initialization of the packet TNC failed"), 30), "no failure shown")
            Assert.False(frmSession.mnuStart.Enabled)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PacketCallExchangesMessagesThroughTheTimewaveTnc()
        PacketCallThroughPseudoTerminal("timewave", "AEA/Timewave")
    End Sub

    <Fact>
    Public Sub PacketCallExchangesMessagesThroughThePtcInPacketHostMode()
        PacketCallThroughPseudoTerminal("scs", "PTC-IIusb")
    End Sub

    <Fact>
    Public Sub PtcInPacketHostModeGetsTheTxDelayInTensOfMilliseconds()
        ' The TX Delay setting is in milliseconds (400 by default); the PTC's TX takes 10 ms units.
        Dim sbdLog As New System.Text.StringBuilder
        Dim intPort As Integer = FreePort()
        StartStandIn("SerialTncs", "scs=" & intPort.ToString, intPort, lstProcesses, sbdLog)
        Dim frmSession As PacketSELSALORSession = OpenPacketSessionOnPseudoTerminal("tcp:127.0.0.1:" & intPort.ToString, "PTC-IIusb")
        Try
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the TNC was not ready")
            SyncLock sbdLog
                Assert.Contains("SCS < TX 40" & Environment.NewLine, sbdLog.ToString)
            End SyncLock
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PactorCallExchangesMessagesThroughTheScsTnc()
        Dim frmSession As PactorSELSALORSession = StartPactorCall()
        Try
            Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("SERIALTNC01", "Inbox"), 60), "no message received")
            Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strOutboxId & ".b2f")), "no message sent")
            Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the link did not end")
        Finally
            CloseSession(frmSession)
        End Try
        Assert.Empty(objDialogs.lstTitles)
    End Sub

    <Fact>
    Public Sub PactorLinkDroppedMidSessionEndsTheCallAndKeepsTheOutbox()
        Dim frmSession As PactorSELSALORSession = StartPactorCall()
        Try
            Assert.True(WaitFor(Function() frmSession.lblFree.Text.StartsWith("Connected"), 30), "no connection")
            lstProcesses(0).Kill()
            lstProcesses(0).WaitForExit()
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the dropped link did not end the call")
            Assert.Contains("*** Disconnected at", frmSession.txtPactorSession.Text)
            Assert.Equal(1, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.False(objExpressDatabase.IsMIDInFolder("SERIALTNC01", "Inbox"))
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    ' The PK-Link session on the PK-Link stand-in through a pseudo-terminal, ready to call W1AW.
    Private Function OpenPkLinkSession() As TwArdopSession
        Dim strPort As String = Path.Combine(strFolder, "ttyPKL")
        lstProcesses.Add(System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("socat", "pty,link=" & strPort & ",raw,echo=0 tcp:127.0.0.1:" & StartSerialTncs("pklink").ToString) With {.UseShellExecute = False}))
        Assert.True(WaitFor(Function() File.Exists(strPort), 10), "socat made no pseudo-terminal")
        objINIFile.WriteString("TwArdop TNC", "Port", strPort)
        objINIFile.WriteString(CallsignAndQualifier(), "Ardop SELSALOR Remote Callsign", "W1AW")
        objINIFile.WriteString(CallsignAndQualifier(), "Ardop SELSALOR Center Frequency", "14105.000")
        frmMain.cmbSessionType.Text = "Timewave PK-Link"
        frmMain.StartSession()
        Dim frmSession As TwArdopSession = CType(objSession, TwArdopSession)
        Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the TNC was not ready")
        Return frmSession
    End Function

    <Fact>
    Public Sub PkLinkCallExchangesMessagesThroughThePkLinkTnc()
        Dim frmSession As TwArdopSession = OpenPkLinkSession()
        Try
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("SERIALTNC01", "Inbox"), 60), "no message received")
            Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strOutboxId & ".b2f")), "no message sent")
            Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the link did not end")
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PkLinkCallThatReachesNoStationShowsTheFailure()
        Dim frmSession As TwArdopSession = OpenPkLinkSession()
        Try
            lstProcesses(0).Kill()
            lstProcesses(0).WaitForExit()
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() frmSession.txtTwArdopSession.Text.Contains("*** Failure connecting to W1AW"), 30), "no failure shown")
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 10), "Start stayed off")
            Assert.Equal(1, objExpressDatabase.CheckPendingOutboundMessages())
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

End Class

''' <summary>
''' Session forms run as StartSession opens them, against the stand-ins of stubs/: the Iridium GO
''' device (stubs/IridiumGo, on the port the test app.config names) with the message server
''' (stubs/MessageServer, on the telnet port the Iridium form uses) behind the satellite link, the
''' message server as a network post office, and a Pactor TNC that cannot be reached. Callsign
''' N0CALL in a fresh program folder; the main window is never shown. A message box a form raises
''' is closed as the operator would and noted.
''' </summary>
<Collection("Globals")>
Public Class SessionFormsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private objDialogs As ModalAnswerer

    Public Sub New()
        strFolder = OpenProgramFolder("SessionForms")
        frmMain = NewSessionMain()
        objDialogs = New ModalAnswerer(Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objDialogs.Dispose()
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    ' Starts a stand-in of stubs/ once no other run holds its port, and waits until it listens there.
    Private Sub StartStandIn(strProject As String, intPort As Integer, strArguments As String)
        Assert.True(WaitFor(Function() Not PortAnswers(intPort), 120), "port " & intPort.ToString & " is held by another run")
        SessionWaits.StartStandIn(strProject, intPort.ToString & " " & strArguments, intPort, lstProcesses)
    End Sub

    ' Opens the session type as the main window's Start Session does.
    Private Function OpenSession(strType As String) As System.Windows.Forms.Form
        frmMain.cmbSessionType.Text = strType
        frmMain.StartSession()
        Return CType(objSession, System.Windows.Forms.Form)
    End Function

    ' The main window was never shown; closed, it stays out of the way when a session closes.
    Private Sub CloseSession(frmSession As System.Windows.Forms.Form)
        frmMain.Dispose()
        frmSession.Close()
    End Sub

    ' A message to W1AW in the Outbox for the server named, and one waiting at the server for N0CALL.
    Private Function PostMessages(strMessageServer As String) As String
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strMyCallsign
            .Source = strMyCallsign
            .Subject = "To the server"
            .MessageServer = strMessageServer
            .RoutingFlag = If(strMessageServer = strCMSMailServer, "C", "L")
            .Body = "Test body"
        End With
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        Directory.CreateDirectory(Path.Combine(strFolder, "mailboxes", "N0CALL"))
        File.WriteAllText(Path.Combine(strFolder, "mailboxes", "N0CALL", "SRVMID000001.b2f"), "MID: SRVMID000001" & vbCrLf & "Date: 2026/12/18 12:00" & vbCrLf & "Type: Private" & vbCrLf &
                          "From: W1AW" & vbCrLf & "To: N0CALL" & vbCrLf & "Subject: From the server" & vbCrLf & "Mbo: W1AW" & vbCrLf & "Body: 9" & vbCrLf & vbCrLf & "Test body" & vbCrLf)
        Return objMessage.MessageId
    End Function

    <Fact>
    Public Sub IridiumGoCallExchangesMessagesOverTheSatelliteLink()
        StartStandIn("MessageServer", 8772, """" & Path.Combine(strFolder, "mailboxes") & """")
        StartStandIn("IridiumGo", 8091, "guest:guest 5 1")
        Dim strMid As String = PostMessages(strCMSMailServer)

        Dim frmSession As TelnetIridiumGoSession = CType(OpenSession("Iridium GO Tortatra"), TelnetIridiumGoSession)
        Try
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 20), "the device was not ready")
            frmSession.mnuStart.PerformClick()

            ' One message out to the server, one in; then the device's internet link is dropped.
            Assert.True(WaitFor(Function() objExpressDatabase.CountFolderEntries("Inbox") = 1, 30), "no message received")
            Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strMid & ".b2f")))
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the link did not end")
            Assert.True(WaitFor(Function() frmSession.txtConnectionStatus.Text = "Connection status: Disconnected", 10), "the device kept its link")
            Assert.Contains("Successfully connected to a CMS", frmSession.txtTelnetSession.Text)
        Finally
            CloseSession(frmSession)
        End Try
        Assert.Equal({"Important notice"}, objDialogs.lstTitles)
    End Sub

    <Fact>
    Public Sub PostOfficeSessionExchangesMessagesWithTheServer()
        StartStandIn("MessageServer", 8772, """" & Path.Combine(strFolder, "mailboxes") & """")
        File.WriteAllText(strDataDirectory & "Telnet PostOffice Favorites.dat", "W1AW-10|127.0.0.1|8772" & vbCrLf)
        Dim strMid As String = PostMessages("W1AW-10")

        Dim frmSession As TelnetMESHSession = CType(OpenSession("Telnet Post Office"), TelnetMESHSession)
        Try
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 10), "the session did not start")
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() objExpressDatabase.CountFolderEntries("Inbox") = 1, 20), "no message received")
            Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strMid & ".b2f")))
            Assert.True(WaitFor(Function() frmSession.txtTelnetSession.Text.Contains("B2 session ended"), 10), "the link did not end")
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PostOfficeStartWithNoServerChosenLeavesStartOn()
        Dim frmSession As TelnetMESHSession = CType(OpenSession("Telnet Post Office"), TelnetMESHSession)
        Try
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 10), "the session did not start")
            frmSession.mnuStart.PerformClick()
            Assert.Contains("You must select a server to connect to.", objDialogs.lstShown)
            Assert.True(frmSession.mnuStart.Enabled)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub IridiumGoThatDoesNotAnswerKeepsStartOff()
        Dim frmSession As TelnetIridiumGoSession = CType(OpenSession("Iridium GO Tortatra"), TelnetIridiumGoSession)
        Try
            Assert.True(WaitFor(Function() frmSession.lblStatus.Text.StartsWith("Error: Unable to access the Iridium GO"), 20))
            Assert.False(frmSession.mnuStart.Enabled)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PactorTncThatCannotBeOpenedRefusesTheCall()
        objINIFile.WriteString("Pactor TNC", "Type", "PTC-IIusb")
        objINIFile.WriteString("Pactor TNC", "Port", Path.Combine(strFolder, "ttyNONE"))
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Remote Callsign", "W1AW")
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Center Frequency", "14105.000")

        Dim frmSession As PactorSELSALORSession = CType(OpenSession("Pactor Tortatra"), PactorSELSALORSession)
        Try
            Assert.True(WaitFor(Function() frmSession.txtPactorSession.Text.Contains("failed to open"), 20), "the TNC failure was not shown")
            Assert.True(frmSession.mnuStart.Enabled)
            frmSession.mnuStart.PerformClick()
            Assert.Contains("*** Pactor TNC is not ready.", frmSession.txtPactorSession.Text)
            Assert.True(frmSession.mnuStart.Enabled)
            Assert.False(frmSession.mnuStop.Enabled)
        Finally
            CloseSession(frmSession)
        End Try
        Assert.False(objSession.Active)
        Assert.Empty(objDialogs.lstTitles)
    End Sub

    ' A baud typed into the Pactor TNC setup that is no number keeps the baud before; the rest is saved.
    <Fact>
    Public Sub PactorSetupWithABaudThatIsNoNumberSavesTheRest()
        intPactorSerialBaud = 38400
        intPactorCsDelay = 50
        intPactorCallTries = 35
        Dim dlgSetup As New PactorSetup("Tortatra")
        dlgSetup.Show()
        dlgSetup.cmbTNCSerialBaud.Text = "fast"
        dlgSetup.txtIPport.Text = "3001"
        dlgSetup.btnUpdate.PerformClick()
        Assert.Equal(38400, objINIFile.GetInteger("Pactor TNC", "Baud", 0))
        Assert.Equal("3001", objINIFile.GetString("Pactor TNC", "IP Port", ""))
        dlgSetup.Dispose()
    End Sub

End Class

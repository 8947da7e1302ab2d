''' <summary>
''' A serial port under Mono, which raises no DataReceived event: the Pactor session form, opened
''' as the main window's Start Session does, drives the SCS PTC stand-in (stubs/SerialTncs) through
''' a serial port, a pseudo-terminal that socat links to it, with the message-server stand-in
''' (stubs/MessageServer) behind the radio link, and the radio control port on a second
''' pseudo-terminal with no rig behind it. Mono opens a pseudo-terminal as a serial port only with
''' the stand-in's ptylines.so in LD_PRELOAD. Callsign N0CALL in a fresh program folder; the main
''' window is never shown.
''' </summary>
<Collection("Globals")>
Public Class SerialPortTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private objDialogs As ModalAnswerer

    Public Sub New()
        strFolder = OpenProgramFolder("SerialPort")
        frmMain = NewSessionMain()
        objDialogs = New ModalAnswerer(Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objDialogs.Dispose()
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    Private Sub Start(strProgram As String, strArguments As String)
        lstProcesses.Add(System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(strProgram, strArguments) With {.UseShellExecute = False}))
    End Sub

    ' A pseudo-terminal in the program folder, linked by socat to the address given.
    Private Function PseudoTerminal(strName As String, strSocatAddress As String, Optional strSocatOptions As String = "") As String
        Dim strPort As String = Path.Combine(strFolder, strName)
        Start("socat", strSocatOptions & "pty,link=" & strPort & ",raw,echo=0 " & strSocatAddress)
        Assert.True(WaitFor(Function() File.Exists(strPort), 10), "socat made no pseudo-terminal")
        Return strPort
    End Function

    <Fact>
    Public Sub PactorCallThroughASerialPortExchangesMessages()
        Dim intServerPort As Integer = FreePort()
        Dim intTncPort As Integer = FreePort(intServerPort)
        StartStandIn("MessageServer", intServerPort.ToString & " """ & Path.Combine(strFolder, "mailboxes") & """", 0, lstProcesses)
        StartStandIn("SerialTncs", "server=127.0.0.1:" & intServerPort.ToString & " scsserial=" & intTncPort.ToString, intTncPort, lstProcesses)

        ' One message waits for N0CALL at the server, in the B2 message form; one waits in the Outbox.
        Directory.CreateDirectory(Path.Combine(strFolder, "mailboxes", "N0CALL"))
        File.WriteAllText(Path.Combine(strFolder, "mailboxes", "N0CALL", "SERIALPORT01.b2f"),
                          "Mid: SERIALPORT01" & vbCrLf & "Date: 2026/12/18 12:00" & vbCrLf & "Type: Private" & vbCrLf & "From: W1AW" & vbCrLf &
                          "To: N0CALL" & vbCrLf & "Subject: From W1AW" & vbCrLf & "Mbo: W1AW" & vbCrLf & "Body: 5" & vbCrLf & vbCrLf & "Hello" & vbCrLf)
        Dim objMessage As New Message With {.MessageDate = Date.UtcNow, .Sender = strMyCallsign, .Source = strMyCallsign, .Subject = "Over a serial port", .Body = "Test body", .RoutingFlag = "C"}
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)

        objINIFile.WriteString("Pactor TNC", "Type", "PTC-IIusb")
        objINIFile.WriteString("Pactor TNC", "Port", PseudoTerminal("ttyPTC", "tcp:127.0.0.1:" & intTncPort.ToString))
        ' The radio's control port is a pseudo-terminal with no rig behind it.
        objINIFile.WriteString("Pactor", "Model", "Icom 7300")
        objINIFile.WriteString("Pactor", "Control Port", PseudoTerminal("ttyRIG", "open:/dev/null", "-u "))
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Remote Callsign", "W1AW")
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Center Frequency", "14105.000")
        frmMain.cmbSessionType.Text = "Pactor Tortatra"
        frmMain.StartSession()
        Dim frmSession As PactorSELSALORSession = CType(objSession, PactorSELSALORSession)
        Try
            Assert.True(WaitFor(Function() frmSession.txtPactorSession.Text.Contains("*** Ready"), 30), "the TNC was not ready")
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("SERIALPORT01", "Inbox"), 60), "no message received")
            Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", objMessage.MessageId & ".b2f")), "no message sent")
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the link did not end")
        Finally
            frmMain.Dispose()
            frmSession.Close()
        End Try
        Assert.Empty(objDialogs.lstTitles)
    End Sub

End Class

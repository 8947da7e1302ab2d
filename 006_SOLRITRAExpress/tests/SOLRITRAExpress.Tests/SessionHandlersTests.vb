''' <summary>
''' The channel handlers of the PK-Link and Pactor Tortatra session forms, a Micom radio's
''' acknowledgement, and the Pactor session log of a sent message, with the forms opened as the main
''' window's Start Session does against the serial-TNC stand-in (stubs/SerialTncs) and, for the call,
''' the message-server stand-in (stubs/MessageServer), on free ports of this machine. The PK-Link and
''' the radio's control port are pseudo-terminals that socat makes (ptylines.so in LD_PRELOAD).
''' Callsign N0CALL in a fresh program folder; the main window is never shown. A question a form
''' asks is answered OK, as the operator would, and noted.
''' </summary>
<Collection("Globals")>
Public Class SessionHandlersTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private objDialogs As ModalAnswerer

    Public Sub New()
        strFolder = OpenProgramFolder("SessionHandlers")
        frmMain = NewSessionMain()
        objDialogs = New ModalAnswerer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objDialogs.Dispose()
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    Private Sub StartProcess(strFile As String, strArguments As String)
        lstProcesses.Add(System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(strFile, strArguments) With {.UseShellExecute = False}))
    End Sub

    ' Starts the serial-TNC stand-in with one TNC of the kind on a free port, its calls linked to the
    ' message server on the port given, and waits until it listens.
    Private Function StartSerialTncs(strKind As String, intServerPort As Integer) As Integer
        Dim intPort As Integer = FreePort()
        Environment.SetEnvironmentVariable("TNCHOSTS_SERVER", "127.0.0.1:" & intServerPort.ToString)
        StartStandIn("SerialTncs", strKind & "=" & intPort.ToString, intPort, lstProcesses)
        Return intPort
    End Function

    ' A pseudo-terminal in the program folder that socat links to the address given.
    Private Function MakePseudoTerminal(strName As String, strSocatAddress As String) As String
        Dim strPort As String = Path.Combine(strFolder, strName)
        StartProcess("socat", "pty,link=" & strPort & ",raw,echo=0 " & strSocatAddress)
        Assert.True(WaitFor(Function() File.Exists(strPort), 10), "socat made no pseudo-terminal")
        Return strPort
    End Function

    ' The PK-Link session on the PK-Link stand-in through a pseudo-terminal, ready to call.
    Private Function OpenPkLinkSession() As TwArdopSession
        objINIFile.WriteString("TwArdop TNC", "Port", MakePseudoTerminal("ttyPKL", "tcp:127.0.0.1:" & StartSerialTncs("pklink", FreePort()).ToString))
        objINIFile.WriteString(CallsignAndQualifier(), "Ardop SELSALOR Center Frequency", "14105.000")
        frmMain.cmbSessionType.Text = "Timewave PK-Link"
        frmMain.StartSession()
        Dim frmSession As TwArdopSession = CType(objSession, TwArdopSession)
        Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the TNC was not ready")
        Return frmSession
    End Function

    ' The Pactor Tortatra session on the PTC stand-in over TCP, its messages to the server on the port given.
    Private Function OpenPactorSession(intServerPort As Integer) As PactorSELSALORSession
        objINIFile.WriteString("Pactor TNC", "Type", "PTC-IIusb")
        objINIFile.WriteString("Pactor TNC", "Port", "(TCP/IP)")
        objINIFile.WriteString("Pactor TNC", "IP Address", "127.0.0.1")
        objINIFile.WriteString("Pactor TNC", "IP Port", StartSerialTncs("scs", intServerPort).ToString)
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Remote Callsign", "W1AW")
        frmMain.cmbSessionType.Text = "Pactor Tortatra"
        frmMain.StartSession()
        Dim frmSession As PactorSELSALORSession = CType(objSession, PactorSELSALORSession)
        Assert.True(WaitFor(Function() frmSession.txtPactorSession.Text.Contains("*** Ready"), 30), "the TNC was not ready")
        Return frmSession
    End Function

    ' The main window was never shown; closed, it stays out of the way when a session closes.
    Private Sub CloseSession(frmSession As System.Windows.Forms.Form)
        frmMain.Dispose()
        frmSession.Close()
    End Sub

    <Fact>
    Public Sub PkLinkFavouriteIsAddedSelectedAndRemoved()
        Dim frmSession As TwArdopSession = OpenPkLinkSession()
        Dim strFavorites As String = strDataDirectory & "Ardop SELSALOR Favorites.dat"
        Try
            frmSession.txtRemoteCallsign.Text = "W1AW"
            frmSession.txtCenterFrequency.Text = "7102.000"
            Assert.Equal("7100.500", frmSession.txtDialFrequency.Text)
            frmSession.btnAddToFavorites.PerformClick()
            Assert.Equal(1, frmSession.cmbFavoriteChannels.Items.Count)
            Assert.Contains("W1AW|7102.000", File.ReadAllText(strFavorites))

            frmSession.txtRemoteCallsign.Text = "K1ABC"
            frmSession.txtCenterFrequency.Text = "14105.000"
            frmSession.btnSelectFavorite.PerformClick()
            Assert.Equal("W1AW", frmSession.txtRemoteCallsign.Text)
            Assert.Equal("7100.500", frmSession.txtDialFrequency.Text)

            frmSession.btnRemoveFromFavorites.PerformClick()
            Assert.Empty(frmSession.cmbFavoriteChannels.Items)
            Assert.DoesNotContain("W1AW", File.ReadAllText(strFavorites))
        Finally
            CloseSession(frmSession)
        End Try
        Assert.Equal({"Confirm adding favorite", "Confirm removing favorite"}, objDialogs.lstTitles)
    End Sub

    <Fact>
    Public Sub MicomRadioWaitsForItsAcknowledgementUntilTheTimerPops()
        ' The radio's control port leads to a port the test answers on as the radio.
        Dim intRadioPort As Integer = FreePort()
        objINIFile.WriteString("TwArdop TNC", "Model", "Micom 3F")
        objINIFile.WriteString("TwArdop TNC", "Control Port", MakePseudoTerminal("ttyRADIO", "tcp-listen:" & intRadioPort.ToString & ",bind=127.0.0.1"))
        blnLogRadioCommands = True
        Dim frmSession As TwArdopSession = OpenPkLinkSession()
        Try
            Using objRadio As New System.Net.Sockets.TcpClient("127.0.0.1", intRadioPort)
                ' The six bytes of an acknowledgement come while the radio waits for them.
                Dim tskAnswer As Task = Task.Run(Sub()
                                                     Threading.Thread.Sleep(300)
                                                     objRadio.GetStream.Write(New Byte() {1, 2, 3, 4, 5, 6}, 0, 6)
                                                 End Sub)
                frmSession.txtCenterFrequency.TextBox.Text = "7102.000"
                tskAnswer.Wait()
            End Using
        Finally
            CloseSession(frmSession)
        End Try
        Dim strLines() As String = File.ReadAllLines(strLogsDirectory & "Radio " & Format(Date.UtcNow, "yyyyMMdd") & ".log")
        ' At start-up nothing answered the radio; the frequency typed was acknowledged.
        Dim intStart As Integer = Array.FindIndex(strLines, Function(s) s.EndsWith("by hand to 14103.500 kHz"))
        Assert.EndsWith("Micom radio did not answer", strLines(intStart + 1))
        Dim intTyped As Integer = Array.FindIndex(strLines, Function(s) s.EndsWith("by hand to 7100.500 kHz"))
        Assert.EndsWith("Micom radio acknowledged", strLines(intTyped + 1))
    End Sub

    <Fact>
    Public Sub PactorDialFollowsTheCentreFrequencyTyped()
        Dim frmSession As PactorSELSALORSession = OpenPactorSession(FreePort())
        Try
            frmSession.txtCenterFrequency.Text = "14105"
            Assert.Equal("14103.500", frmSession.txtDialFrequency.Text)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub PactorLogShowsNoBinaryOfTheMessagesSent()
        Dim intServerPort As Integer = FreePort()
        StartStandIn("MessageServer", intServerPort.ToString & " """ & Path.Combine(strFolder, "mailboxes") & """", 0, lstProcesses)
        ' Six messages go in two batches of proposals: the second batch is echoed after the
        ' compressed blocks of the first.
        For intMessage As Integer = 1 To 6
            Dim objMessage As New Message
            With objMessage
                .MessageDate = Date.UtcNow
                .Sender = strMyCallsign
                .Source = strMyCallsign
                .Subject = "Compressed subject"
                .Body = "Test body " & intMessage.ToString
                .RoutingFlag = "C"
            End With
            objMessage.AddAddress("W1AW")
            Assert.True(objMessage.EncodeMime())
            objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
            objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        Next
        objINIFile.WriteString(CallsignAndQualifier(), "Pactor SELSALOR Center Frequency", "14105.000")

        Dim frmSession As PactorSELSALORSession = OpenPactorSession(intServerPort)
        Try
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() objExpressDatabase.CheckPendingOutboundMessages() = 0, 60), "messages left unsent")
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 30), "the link did not end")
            ' Each proposal's echo is shown as a line of its own; the blocks, which carry the subject, are not.
            Assert.Equal(6, Text.RegularExpressions.Regex.Matches(frmSession.txtPactorSession.Text, "   FC EM ").Count)
            Assert.DoesNotContain("Compressed subject", frmSession.txtPactorSession.Text)
        Finally
            CloseSession(frmSession)
        End Try
        Assert.Empty(objDialogs.lstTitles)
    End Sub

End Class

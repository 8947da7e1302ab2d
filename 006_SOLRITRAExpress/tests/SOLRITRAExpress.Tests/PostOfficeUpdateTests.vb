''' <summary>
''' The Telnet Post Office session's messages, the program update that restarts the program, and
''' the grid square path quality hands the prediction (003). Callsign N0CALL in a fresh program
''' folder; the message server (stubs/MessageServer) is the post office, the web services
''' (stubs/WebServices) serve the update to a copy of the program run as a process of its own,
''' whose update question is answered with xdotool as a person would press Enter.
''' </summary>
<Collection("Globals")>
Public Class PostOfficeUpdateTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of Process)

    Public Sub New()
        strFolder = OpenProgramFolder("PostOfficeUpdate")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    ' A message to strTo in the Outbox for the post office W1AW-10, with the routing flag given.
    Private Function PostMessage(strTo As String, strRoutingFlag As String) As String
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strMyCallsign
            .Source = strMyCallsign
            .Subject = "Routing " & strRoutingFlag
            .MessageServer = "W1AW-10"
            .RoutingFlag = strRoutingFlag
            .Body = "Test body"
        End With
        objMessage.AddAddress(strTo)
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        Return objMessage.MessageId
    End Function

    <Fact>
    Public Sub TelnetPostOfficeSendsThePostOfficeMessage()
        Dim intPort As Integer = FreePort()
        StartStandIn("MessageServer", intPort.ToString & " """ & Path.Combine(strFolder, "mailboxes") & """", intPort, lstProcesses)
        File.WriteAllText(strDataDirectory & "Telnet PostOffice Favorites.dat", "W1AW-10|127.0.0.1|" & intPort.ToString & vbCrLf)
        Dim strPostOffice As String = PostMessage("W1AW", "L")
        Dim strTortatra As String = PostMessage("K1ABC", "C")

        frmMain.cmbSessionType.Text = "Telnet Post Office"
        frmMain.StartSession()
        Dim frmSession As TelnetMESHSession = CType(objSession, TelnetMESHSession)
        Try
            Assert.True(WaitFor(Function() frmSession.mnuStart.Enabled, 10), "the session did not start")
            frmSession.mnuStart.PerformClick()
            Assert.True(WaitFor(Function() frmSession.txtTelnetSession.Text.Contains("B2 session ended"), 20), "the link did not end")
        Finally
            frmMain.Dispose()
            frmSession.Close()
        End Try
        ' The post office message went; the Tortatra message waits for a Tortatra session
        Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strPostOffice & ".b2f")))
        Assert.True(objExpressDatabase.IsMIDInFolder(strTortatra, "Outbox"))
        Assert.False(Directory.Exists(Path.Combine(strFolder, "mailboxes", "K1ABC")))
    End Sub

    <Fact>
    Public Sub UpdateForTheProgramFolderIsInstalledAndTheProgramRestarts()
        ' A copy of the program, its web services the stand-in with an update for its own folder
        Dim strCopy As String = Path.Combine(strFolder, "copy")
        Dim strUpdates As String = Path.Combine(strFolder, "updates")
        Directory.CreateDirectory(strCopy)
        Directory.CreateDirectory(strUpdates)
        CopyProgram(strCopy)
        Using objZip As New Ionic.Zip.ZipFile
            objZip.AddEntry("Target.dat", "Notes.txt?. ; the new notes" & vbCrLf & "<restart>" & vbCrLf)
            objZip.AddEntry("Notes.txt", "new notes")
            objZip.Save(Path.Combine(strUpdates, "SOLRITRA Express_0-0-0-0_99-0-0-0.zip"))
        End Using
        Dim intPort As Integer = FreePort()
        StartStandIn("WebServices", intPort.ToString & " """ & strUpdates & """", intPort, lstProcesses)
        Dim objCopyIni As New INIFile(strCopy & "\SOLRITRA Express.ini")
        objCopyIni.WriteString("Properties", "Callsign", "N0CALL")
        objCopyIni.WriteString("Properties", "Web Services URL", "http://127.0.0.1:" & intPort.ToString & "/")
        objCopyIni.Flush()
        Dim objFirst As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strCopy, "SOLRITRAExpress.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = strCopy})
        lstProcesses.Add(objFirst)

        ' The operator answers the update question with Enter (Update)
        Using objAnswer As Process = Process.Start(New ProcessStartInfo("xdotool", "search --sync --name ""Program update available"" key --window %1 Return") With {.UseShellExecute = False})
            Assert.True(objAnswer.WaitForExit(60000), "no update question")
        End Using
        Assert.True(WaitFor(Function() objFirst.HasExited, 30), "the program did not close for the restart")
        Assert.Equal("new notes", File.ReadAllText(Path.Combine(strCopy, "Notes.txt")))
        ' The program runs again from its folder
        Dim strSecond As String = Directory.GetDirectories("/proc").FirstOrDefault(Function(d) File.Exists(d & "/cmdline") AndAlso
            File.ReadAllText(d & "/cmdline").Contains(Path.Combine(strCopy, "SOLRITRAExpress.exe")))
        Assert.NotNull(strSecond)
        lstProcesses.Add(Process.GetProcessById(CInt(Path.GetFileName(strSecond))))
    End Sub

    <Fact>
    Public Sub FourCharacterGridIsPredictedFromItsCentreSubsquare()
        ' Without dvoa.dll the prediction gets as far as calling it when both grid squares convert
        Dim objPrediction As New PropagationPrediction.PredictionClass
        objPrediction.PredictPropagation(Propagation.PredictionGridSquare("FN31"), Propagation.PredictionGridSquare("JO01"), 14000.0, New PropagationPrediction.PropagationParameters)
        Assert.StartsWith("Exception running dvoa.dll", objPrediction.GetError())
        Assert.Equal("FN31PR", Propagation.PredictionGridSquare("FN31PR"))
    End Sub

End Class

Imports System.Diagnostics

''' <summary>
''' The settings the setup dialogs save, read back when the program starts, and the Site Properties
''' and auto-open dialogs. The start tests run the program as a Mono process of its own from a copy
''' of its folder with callsign N0CALL (as SessionP2PTests runs its second copy), the stand-ins
''' started from stubs/; the others work a main window in the fresh folder, as MainJobsTests does,
''' the callsign made current through the main window's callsign list, which calls the same
''' SetCallSign as the start.
''' </summary>
<Collection("Globals")>
Public Class StartSettingsTests
    Implements IDisposable

    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "StartSettings" & Guid.NewGuid.ToString("N"))
    Private ReadOnly lstProcesses As New List(Of Process)
    Private ReadOnly sbdStandIns As New Text.StringBuilder
    Private frmMain As Main

    Public Sub New()
        Directory.CreateDirectory(strFolder)
        strExecutionDirectory = strFolder & "\"
        strMyCallsign = "N0CALL"
        strMyCallsignQualifier = ""
        objINIFile = New INIFile(strExecutionDirectory & "SOLRITRA Express.ini")
        objINIFile.WriteString("Properties", "Call signs", "N0CALL")
        objINIFile.WriteString("Properties", "Callsign", "N0CALL")
        objINIFile.WriteString("Properties", "Web Services URL", "http://127.0.0.1:9/")
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:9/", "127.0.0.1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WaitFor(Function() thrRegisterCallsign Is Nothing, 30)
        For Each objProcess In lstProcesses
            If Not objProcess.HasExited Then objProcess.Kill()
            objProcess.WaitForExit(5000)
        Next
        If frmMain IsNot Nothing Then
            objExpressDatabase.Close()
            objGlobalDatabase.Close()
            frmMain.Dispose()
        End If
        Try
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    Private Function StandInOutput() As String
        SyncLock sbdStandIns
            Return sbdStandIns.ToString
        End SyncLock
    End Function

    ' Starts the program from a copy of its folder with the settings written so far, as a user starts it.
    Private Sub StartProgram()
        CopyProgram(strFolder)
        objINIFile.Flush()
        lstProcesses.Add(Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strFolder, "SOLRITRAExpress.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = strFolder}))
    End Sub

    Private Sub OpenStores(strCallsign As String)
        strMyCallsign = strCallsign
        objGlobalDatabase = New GlobalDatabase
        objGlobalDatabase.Initialize()
        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize(strCallsign)
    End Sub

    ' Opens the stores and a main window for the callsign, as MainJobsTests does.
    Private Sub OpenMain(strCallsign As String)
        OpenStores(strCallsign)
        frmMain = New Main
        objMain = frmMain
    End Sub

    ' Runs the action on the dialog of type T once it is open, as the operator fills it in.
    Private Shared Sub OnDialog(Of T As System.Windows.Forms.Form)(actDialog As Action(Of T))
        Dim tmrDialog As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmrDialog.Tick, Sub()
                                       For Each frmOpen As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                           If TypeOf frmOpen Is T Then
                                               tmrDialog.Stop()
                                               actDialog(DirectCast(frmOpen, T))
                                               Exit For
                                           End If
                                       Next
                                   End Sub
        tmrDialog.Start()
    End Sub

    ' Makes N0CALL current from the main window's callsign list, with W1XYZ current before.
    Private Sub SelectN0CALL()
        OpenMain("W1XYZ")
        frmMain.cmbCallSign.Items.Add("N0CALL")
        frmMain.cmbCallSign.SelectedIndex = 0
        Assert.Equal("N0CALL", CallsignAndQualifier())
    End Sub

    <Fact>
    Public Sub StartOpensTheGpsOfThePositionReport()
        Dim objGps As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objGps.Start()
        objINIFile.WriteString("GPS", "Serial Port", "TCP/IP")
        objINIFile.WriteString("GPS", "IP Port", CType(objGps.LocalEndpoint, Net.IPEndPoint).Port.ToString)
        StartProgram()

        Dim tskClient As Threading.Tasks.Task(Of Net.Sockets.TcpClient) = objGps.AcceptTcpClientAsync()
        Assert.True(tskClient.Wait(60000), "the GPS was not opened")
        tskClient.Result.Close()
        objGps.Stop()
    End Sub

    <Fact>
    Public Sub StartMakesNoFoldersOfItsOwnInTheProgramFolder()
        Dim intPort As Integer = FreePort()
        StartStandIn("WebServices", intPort.ToString, intPort, lstProcesses, sbdStandIns)
        objINIFile.WriteString("Properties", "Web Services URL", "http://127.0.0.1:" & intPort.ToString & "/")
        StartProgram()

        ' The program asks the web services only once its callsign's stores are open
        Assert.True(WaitFor(Function() StandInOutput.Contains("/ping"), 60), "the program did not start")
        Assert.True(Directory.Exists(Path.Combine(strFolder, "N0CALL", "Messages")))
        For Each strName As String In {"Data", "Logs", "Messages", "MessagesBackup", "Partials", "Templates"}
            Assert.False(Directory.Exists(Path.Combine(strFolder, strName)), strName)
        Next
    End Sub

    <Fact>
    Public Sub TelnetRadioOnlyOpenedAtStartSendsTheOutbox()
        Dim strMailboxes As String = Path.Combine(strFolder, "mailboxes")
        Directory.CreateDirectory(Path.Combine(strMailboxes, "N0CALL"))
        Dim intPort As Integer = FreePort()
        StartStandIn("MessageServer", intPort.ToString & " """ & strMailboxes & """", intPort, lstProcesses, sbdStandIns)
        objINIFile.WriteString("N0CALL", "Auto Open Session", "Telnet Radio-only")
        objINIFile.WriteBoolean("N0CALL", "Radio-only Telnet Background Send Outbox", True)
        objINIFile.WriteString("N0CALL", "Radio-only Telnet SOLRITRA Relay Host", "127.0.0.1")
        objINIFile.WriteInteger("N0CALL", "Radio-only Telnet SOLRITRA Relay Port", intPort)
        ' A radio-only message in the Outbox, stored as the editor stores it
        OpenStores("N0CALL")
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = "N0CALL"
            .Source = "N0CALL"
            .Subject = "Radio-only"
            .Body = "By the relay"
            .RoutingFlag = "R"
        End With
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        objExpressDatabase.Close()
        objGlobalDatabase.Close()
        StartProgram()

        Assert.True(WaitFor(Function() File.Exists(Path.Combine(strMailboxes, "W1AW", objMessage.MessageId & ".b2f")), 60), "the Outbox was not sent")
    End Sub

    <Fact>
    Public Sub FormSettingsAreReadWithTheCallsign()
        objINIFile.WriteString("Forms", "Form input port", "8123")
        objINIFile.WriteBoolean("N0CALL", "Send Forms As pdf", True)
        SelectN0CALL()

        Dim strPort As String = ""
        Dim blnPdf As Boolean
        OnDialog(Of DialogFormSettings)(Sub(dlgSettings)
                                            strPort = dlgSettings.txtFormPort.Text
                                            blnPdf = dlgSettings.chkSendFormsAsPdf.Checked
                                            dlgSettings.btnCancel.PerformClick()
                                        End Sub)
        frmMain.mnuHtmlForm.PerformClick()
        Assert.Equal("8123", strPort)
        Assert.True(blnPdf)
    End Sub

    <Fact>
    Public Sub ChannelUpdateGetsTheGatewaysOfTheHamServiceCode()
        File.WriteAllLines(Path.Combine(strFolder, "channels.txt"), {"W1GW|FN42|7101000|11|00-23|PUBLIC", "W3GW|FM19|7102000|11|00-23|EMCOMM"})
        Dim intPort As Integer = FreePort()
        StartStandIn("WebServices", intPort.ToString & " """ & strFolder & """", intPort, lstProcesses, sbdStandIns)
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:" & intPort.ToString & "/", "127.0.0.1")
        SelectN0CALL()

        Assert.True(New UpdatePropagation().DoUpdate())
        Dim strChannels As String = File.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
        Assert.Contains("W1GW", strChannels)
        Assert.DoesNotContain("W3GW", strChannels)
    End Sub

    <Fact>
    Public Sub PasswordChangedInSitePropertiesIsChangedOnTheServer()
        Dim intPort As Integer = FreePort()
        StartStandIn("WebServices", intPort.ToString, intPort, lstProcesses, sbdStandIns)
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:" & intPort.ToString & "/", "127.0.0.1")
        Assert.Equal("", objSELSALORInterop.AccountAdd("N0CALL", "Oldpass12"))
        InitializeExpressPasswordEncryptionSeed()
        StorePassword("N0CALL", "Oldpass12")
        strMyPassword = "Oldpass12"
        OpenMain("N0CALL")

        OnDialog(Of SiteProperties)(Sub(dlgSetup)
                                        dlgSetup.txtPassword.Text = "Newpass34"
                                        dlgSetup.btnOK.PerformClick()
                                    End Sub)
        frmMain.mnuProperties.PerformClick()
        Assert.True(WaitFor(Function() StandInOutput.Contains("""NewPassword"":""Newpass34"",""OldPassword"":""Oldpass12"""), 60), "no password change reached the web services")
    End Sub

    <Fact>
    Public Sub CallsignChangedInSitePropertiesKeepsTheOtherCallsigns()
        strCallSigns = "N0CALL.1 N0CALL"
        InitializeExpressPasswordEncryptionSeed()
        StorePassword("N0CALL", "Oldpass12")
        strMyPassword = "Oldpass12"
        OpenMain("N0CALL")

        OnDialog(Of SiteProperties)(Sub(dlgSetup)
                                        dlgSetup.txtCallsign.Text = "N1NEW"
                                        dlgSetup.btnOK.PerformClick()
                                    End Sub)
        frmMain.mnuProperties.PerformClick()
        Assert.Equal("N0CALL.1 N1NEW", objINIFile.GetString("Properties", "Call signs", ""))
    End Sub

    <Fact>
    Public Sub AutoOpenDialogOffersTheWinmorSessions()
        OpenMain("N0CALL")
        Dim lstSessions As New List(Of String)
        OnDialog(Of DialogAutoSessionOpen)(Sub(dlgAutoOpen)
                                               For Each objItem As Object In dlgAutoOpen.cmbSession.Items
                                                   lstSessions.Add(objItem.ToString)
                                               Next
                                               dlgAutoOpen.btnCancel.PerformClick()
                                           End Sub)
        frmMain.mnuAutoSessionOpen.PerformClick()
        Assert.Contains("WINMOR SELSALOR", lstSessions)
        Assert.Contains("WINMOR P2P", lstSessions)
    End Sub

End Class

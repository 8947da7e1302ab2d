Imports System.Diagnostics

''' <summary>
''' The jobs the web-service stand-in (stubs/WebServices) serves, with hybrid.txt and catalog.txt in
''' its folder: the MPS list of Hybrid Network Parameters, Register MPS via Internet, and the inquiry
''' catalog fetched over the Internet and read back by the catalog dialog; and a secure login the
''' message-server stand-in (stubs/MessageServer) refuses and then accepts. Callsign N0CALL in a
''' fresh program folder; each message box is answered OK.
''' </summary>
<Collection("Globals")>
Public Class WebServiceJobsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of Process)

    Public Sub New()
        strFolder = OpenProgramFolder("WebServiceJobs")
        strMyPassword = "secret"
        strServiceCodes = "PUBLIC"
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        File.WriteAllText(strFolder & "/hybrid.txt", "K1MPS|True|False" & vbLf & "W2HYB|False|True" & vbLf)
        File.WriteAllText(strFolder & "/catalog.txt", "WEATHER|WX_US_NE|Northeast US forecast|2400|2026-12-01" & vbLf &
            "PROPAGATION|PROP_3DAY|Three-day solar and geomagnetic outlook with the HF band conditions|1200|2026-12-10" & vbLf)
        lstProcesses.Add(FormsTemplatesTests.StartWebServices(strFolder))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WaitFor(Function() lstBackgroundThreads.Count = 0, 30)
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    <Fact>
    Public Sub HybridStationsAreListedAsMpsInHybridNetworkParameters()
        ' At the first open the person agrees to create the list of SOLRITRA available as MPS
        Using frmParameters As New RadioNetworkParameters, objAnswerer As New ModalAnswerer
            frmParameters.Show()
            Assert.True(WaitFor(Function() frmParameters.cmbMPS1.Items.Count > 1, 30), String.Join("; ", objAnswerer.lstShown))
            Assert.Equal({"", "K1MPS", "W2HYB"}, frmParameters.cmbMPS1.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterMpsReplacesTheStationsRegisteredBefore()
        File.WriteAllText(strDataDirectory & "MPS Available.dat", "K1MPS" & vbCrLf & "W2HYB" & vbCrLf)
        Using frmParameters As New RadioNetworkParameters, objAnswerer As New ModalAnswerer
            frmParameters.Show()
            Assert.True(WaitFor(Function() frmParameters.cmbMPS1.Items.Count > 1, 30))
            For Each strMPS As String In {"K1MPS", "W2HYB"}
                frmParameters.cmbMPS1.Text = strMPS
                frmParameters.btnRegisterMPSviaInternet.PerformClick()
                ' What "Display list of SOLRITRA available as MPS" shows: every registration on the server
                Assert.Equal({strMPS}, GetAllMPS().Keys)
                Assert.Equal(1, GetAllMPS()(strMPS).intNumUsers)
            Next
            Assert.Contains(objAnswerer.lstShown, Function(s) s.StartsWith("MPS successfully registered"))
        End Using
        Assert.Equal("W2HYB", objINIFile.GetString("N0CALL", "MPS1", ""))
    End Sub

    <Fact>
    Public Sub SaveWithEveryMpsClearedRemovesTheRegistrations()
        File.WriteAllText(strDataDirectory & "MPS Available.dat", "K1MPS" & vbCrLf)
        Using frmParameters As New RadioNetworkParameters, objAnswerer As New ModalAnswerer
            frmParameters.Show()
            Assert.True(WaitFor(Function() frmParameters.cmbMPS1.Items.Count > 1, 30))
            frmParameters.cmbMPS1.Text = "K1MPS"
            frmParameters.btnRegisterMPSviaInternet.PerformClick()
            Assert.Equal({"K1MPS"}, GetAllMPS().Keys)
            frmParameters.cmbMPS1.Text = ""
            frmParameters.btnSave.PerformClick()
        End Using
        Assert.Empty(GetAllMPS())
        Assert.Equal("", objINIFile.GetString("N0CALL", "MPS1", ""))
    End Sub

    <Fact>
    Public Sub CatalogFetchedOverTheInternetIsListedByTheCatalogDialog()
        Assert.Equal("", UpdateCatalogListViaInternet())
        Using dlgCatalog As New SELSALORCatalog
            dlgCatalog.Show()
            Dim lstRows = dlgCatalog.lvwCatalog.Items.Cast(Of System.Windows.Forms.ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of System.Windows.Forms.ListViewItem.ListViewSubItem).Select(Function(s) s.Text)))
            Assert.Equal({"WEATHER|WX_US_NE|Northeast US forecast|2400|2026/12/01",
                          "PROPAGATION|PROP_3DAY|Three-day solar and geomagnetic outlook with the HF band condi|1200|2026/12/10"}, lstRows)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedSecureLoginIsFollowedByAGoodOne()
        Dim strMailboxes As String = Path.Combine(strFolder, "mailboxes")
        Directory.CreateDirectory(Path.Combine(strMailboxes, "N0CALL"))
        File.WriteAllText(Path.Combine(strMailboxes, "N0CALL", "password"), "secret")
        StartStandIn("MessageServer", "8772 """ & strMailboxes & """ 8773", 8773, lstProcesses)

        objSELSALORInterop.CMSHost = "localhost"   ' the certificate's name (Mono matches no IP address)
        ' The Outbox message is proposed with the login, so it waits at the server when the password is refused
        Dim objMessage As New Message With {.MessageDate = Date.UtcNow, .Sender = "N0CALL", .Source = "N0CALL", .Subject = "After login", .Body = "Body", .RoutingFlag = "C"}
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        frmMain.cmbSessionType.Text = "Telnet Tortatra"
        strMyPassword = "wrong"
        frmMain.StartSession()
        Assert.True(WaitFor(Function() lstBackgroundThreads.Count = 0, 60))
        Assert.Contains("*** Secure login failed", File.ReadAllText(strLogsDirectory & "SOLRITRA Express " & Format(Date.UtcNow, "yyyyMMdd") & ".log"))
        Assert.True(objExpressDatabase.IsMIDInFolder(objMessage.MessageId, "Outbox"))

        strMyPassword = "secret"
        frmMain.StartSession()
        Assert.True(WaitFor(Function() lstBackgroundThreads.Count = 0, 60))
        Assert.True(objExpressDatabase.IsMIDInFolder(objMessage.MessageId, "Sent Items"))
        Assert.True(File.Exists(Path.Combine(strMailboxes, "W1AW", objMessage.MessageId & ".b2f")))
    End Sub

End Class

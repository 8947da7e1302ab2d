Imports System.Diagnostics

''' <summary>
''' A message the program builds itself (the catalog dialog's request, saved with no routing flag)
''' goes out over Telnet Tortatra started as the main window's Start Session does, with the
''' background-poll setting "Telnet Background Send Outbox" left off, to the message-server
''' stand-in (stubs/MessageServer, SSL port 8773, CMS Host localhost). Callsign N0CALL in a fresh
''' program folder; the main window is never shown.
''' </summary>
<Collection("Globals")>
Public Class OutboxSendTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly strMailboxes As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of Process)

    Public Sub New()
        strFolder = OpenProgramFolder("OutboxSend")
        strMailboxes = Path.Combine(strFolder, "mailboxes")
        Directory.CreateDirectory(Path.Combine(strMailboxes, "N0CALL"))
        Dim intWebPort As Integer = FreePort()
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:" & intWebPort.ToString & "/", "localhost")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        StartStandIn("WebServices", intWebPort.ToString, intWebPort, lstProcesses)
        StartStandIn("MessageServer", FreePort(intWebPort).ToString & " """ & strMailboxes & """ 8773", 8773, lstProcesses)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WaitFor(Function() lstBackgroundThreads.Count = 0, 30)
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    <Fact>
    Public Sub MessageWithNoFlagGoesOverTelnetTortatraStartedByTheUser()
        blnTelnetBackgroundSendOutbox = False
        Using dlgCatalog As New SELSALORCatalog, objAnswerer As New ModalAnswerer
            dlgCatalog.Show()
            dlgCatalog.btnUpdateCatalog.PerformClick()
        End Using
        Dim strMid As String = objExpressDatabase.GetOutboxMessageIDList().Values.Single
        Assert.Equal("", objExpressDatabase.GetRoutingFlag(strMid))

        frmMain.cmbSessionType.Text = "Telnet Tortatra"
        frmMain.StartSession()
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder(strMid, "Sent Items"), 60), "the request stayed in the Outbox")
        Assert.Contains("LIST", File.ReadAllText(Path.Combine(strMailboxes, "INQUIRY", strMid & ".b2f")))
    End Sub

End Class

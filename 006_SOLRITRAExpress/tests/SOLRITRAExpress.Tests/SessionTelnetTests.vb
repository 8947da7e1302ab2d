Imports System.Diagnostics

''' <summary>
''' The background telnet sends, started as the main window's Start Session does (which sends the
''' Outbox whatever the background-poll setting "Telnet Background Send Outbox"), against the
''' message-server stand-in (stubs/MessageServer): Telnet Tortatra over SSL on port 8773, the port
''' the code names (certificate made and trusted in Mono's store by .ci/run, CMS Host localhost),
''' and Telnet P2P to a station of the P2P favorites. The web-service stand-in answers the
''' Internet check. Callsign N0CALL in a fresh program folder; the main window is never shown.
''' </summary>
<Collection("Globals")>
Public Class SessionTelnetTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly strMailboxes As String
    Private ReadOnly intServerPort As Integer = FreePort()
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of Process)

    Public Sub New()
        strFolder = OpenProgramFolder("SessionTelnet")
        strMailboxes = Path.Combine(strFolder, "mailboxes")
        Directory.CreateDirectory(Path.Combine(strMailboxes, "N0CALL"))
        Dim intWebPort As Integer = FreePort(intServerPort)
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:" & intWebPort.ToString & "/", "localhost")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain

        StartStandIn("WebServices", intWebPort.ToString, intWebPort, lstProcesses)
        StartStandIn("MessageServer", intServerPort.ToString & " """ & strMailboxes & """ 8773", 8773, lstProcesses)
        File.WriteAllText(Path.Combine(strMailboxes, "N0CALL", "SESSIONTEL01.b2f"),
                          "Mid: SESSIONTEL01" & vbCrLf & "Date: 2026/12/18 12:00" & vbCrLf & "Type: Private" & vbCrLf & "From: W1AW" & vbCrLf &
                          "To: N0CALL" & vbCrLf & "Subject: From W1AW" & vbCrLf & "Mbo: W1AW" & vbCrLf & "Body: 5" & vbCrLf & vbCrLf & "Hello" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The background send ends after the last message; the stores close only then.
        WaitFor(Function() lstBackgroundThreads.Count = 0, 30)
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    Private Shared Function QueueOutboxMessage(blnPeerToPeer As Boolean) As String
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strMyCallsign
            .Source = strMyCallsign
            .Subject = "Over telnet"
            .Body = "Test body"
            .RoutingFlag = "C"
            .PeerToPeer = blnPeerToPeer
        End With
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        Return objMessage.MessageId
    End Function

    Private Sub StartSession(strType As String)
        frmMain.cmbSessionType.Text = strType
        frmMain.StartSession()
    End Sub

    <Fact>
    Public Sub TelnetTortatraExchangesMessagesOverSsl()
        Dim strMid As String = QueueOutboxMessage(False)
        StartSession("Telnet Tortatra")
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("SESSIONTEL01", "Inbox"), 60), "no message received")
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder(strMid, "Sent Items"), 30), "no message sent")
        Assert.True(File.Exists(Path.Combine(strMailboxes, "W1AW", strMid & ".b2f")))

        ' The counts View Usage Statistics shows for this month, once the session has ended
        Assert.True(WaitFor(Function() lstBackgroundThreads.Count = 0, 30), "session did not end")
        Dim intMonth As Integer = Date.UtcNow.Month - 1
        Assert.Equal(1, objUsageStats.GetValue(intMonth, objUsageStats.intUsixIncomingCMS))
        Assert.Equal(1, objUsageStats.GetValue(intMonth, objUsageStats.intUsixOutgoingCMS))
        Assert.Equal(0, objUsageStats.GetValue(intMonth, objUsageStats.intUsixOutgoingMESH))
    End Sub

    <Fact>
    Public Sub MessageWithNoFlagGoesOverTelnetTortatraStartedByTheUser()
        ' The catalog dialog's request is saved with no routing flag
        Using dlgCatalog As New SELSALORCatalog, objAnswerer As New ModalAnswerer
            dlgCatalog.Show()
            dlgCatalog.btnUpdateCatalog.PerformClick()
        End Using
        Dim strMid As String = objExpressDatabase.GetOutboxMessageIDList().Values.Single
        Assert.Equal("", objExpressDatabase.GetRoutingFlag(strMid))

        StartSession("Telnet Tortatra")
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder(strMid, "Sent Items"), 60), "the request stayed in the Outbox")
        Assert.Contains("LIST", File.ReadAllText(Path.Combine(strMailboxes, "INQUIRY", strMid & ".b2f")))
    End Sub

    <Fact>
    Public Sub TelnetP2PSendDeliversToTheStationsMailbox()
        File.WriteAllText(strDataDirectory & "Telnet P2P Favorites.dat", "W1AW|127.0.0.1|" & intServerPort.ToString & "||0|True" & vbCrLf)
        Dim strMid As String = QueueOutboxMessage(True)
        StartSession("Telnet P2P")
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder(strMid, "Sent Items"), 60), "no message sent")
        Assert.True(File.Exists(Path.Combine(strMailboxes, "W1AW", strMid & ".b2f")))
    End Sub

End Class

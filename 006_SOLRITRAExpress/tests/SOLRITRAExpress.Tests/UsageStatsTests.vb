Imports System.Diagnostics

''' <summary>
''' The usage statistics of a Telnet Tortatra session, started as the main window's Start Session
''' does, against the message-server stand-in over SSL on port 8773 (as SessionTelnetTests), in a
''' fresh program folder with callsign N0CALL.
''' </summary>
<Collection("Globals")>
Public Class UsageStatsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly strMailboxes As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of Process)

    Public Sub New()
        strFolder = OpenProgramFolder("UsageStats")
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
    Public Sub TelnetTortatraCountsOneSentAndOneReceivedAsCMS()
        File.WriteAllText(Path.Combine(strMailboxes, "N0CALL", "USAGE01.b2f"),
                          "Mid: USAGE01" & vbCrLf & "Date: 2026/12/18 12:00" & vbCrLf & "Type: Private" & vbCrLf & "From: W1AW" & vbCrLf &
                          "To: N0CALL" & vbCrLf & "Subject: From W1AW" & vbCrLf & "Mbo: W1AW" & vbCrLf & "Body: 5" & vbCrLf & vbCrLf & "Hello" & vbCrLf)
        Dim objMessage As New Message With {.MessageDate = Date.UtcNow, .Sender = strMyCallsign, .Source = strMyCallsign, .Subject = "Counted", .Body = "Test body", .RoutingFlag = "C"}
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)

        frmMain.cmbSessionType.Text = "Telnet Tortatra"
        frmMain.StartSession()
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("USAGE01", "Inbox"), 60), "no message received")
        Assert.True(WaitFor(Function() lstBackgroundThreads.Count = 0, 30), "session did not end")
        Assert.True(objExpressDatabase.IsMIDInFolder(objMessage.MessageId, "Sent Items"))

        ' The counts ViewUsageStats shows for this month.
        Dim intMonth As Integer = Date.UtcNow.Month - 1
        Assert.Equal(1, objUsageStats.GetValue(intMonth, objUsageStats.intUsixIncomingCMS))
        Assert.Equal(1, objUsageStats.GetValue(intMonth, objUsageStats.intUsixOutgoingCMS))
        Assert.Equal(0, objUsageStats.GetValue(intMonth, objUsageStats.intUsixOutgoingMESH))
    End Sub

End Class

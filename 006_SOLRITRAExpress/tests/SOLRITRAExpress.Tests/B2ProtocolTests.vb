Imports System.Diagnostics
Imports System.Text
Imports System.Threading

''' <summary>
''' B2 exchanges in a fresh program folder with callsign N0CALL: a background post-office session
''' against the message server stand-in, and the engine's answers to a remote station's lines.
''' </summary>
<Collection("Globals")>
Public Class B2ProtocolTests
    Implements IDisposable

    Private Shared ReadOnly objLatin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
    Private ReadOnly strRoot As String

    Public Sub New()
        strRoot = OpenProgramFolder("B2Protocol")
        strMyGridSquare = "FN31PR"
        strMyPassword = ""
        objUsageStats = New UsageStats
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        strMyPassword = ""
        CloseProgramFolder(strRoot, Nothing, Nothing)
    End Sub

    Private Shared Function QueueOutboxMessage(strServer As String) As String
        Dim objMessage As New Message
        objMessage.Sender = strMyCallsign
        objMessage.AddAddress("K1ABC")
        objMessage.Subject = "Test to K1ABC"
        objMessage.Body = "Hello K1ABC" & vbCrLf
        objMessage.MessageDate = Date.UtcNow
        objMessage.RoutingFlag = "L"
        objMessage.MessageServer = strServer
        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False, False)
        Return objMessage.MessageId
    End Function

    <Fact>
    Public Sub PostOfficeSessionSendsOneMessageAndReceivesOne()
        Dim strMailboxes As String = Path.Combine(strRoot, "mailboxes")
        Dim strMyMailbox As String = Path.Combine(strMailboxes, "N0CALL")
        Directory.CreateDirectory(strMyMailbox)
        File.WriteAllText(Path.Combine(strMyMailbox, "password"), "secret")
        File.WriteAllText(Path.Combine(strMyMailbox, "INBOUND1.b2f"), "MID: INBOUND1" & vbCrLf & "Date: 2026/12/18 10:00" & vbCrLf &
            "Type: Private" & vbCrLf & "From: K1ABC" & vbCrLf & "To: N0CALL" & vbCrLf & "Subject: Hello from K1ABC" & vbCrLf &
            "Mbo: K1ABC" & vbCrLf & "Body: 7" & vbCrLf & vbCrLf & "Hello" & vbCrLf, objLatin1)
        strMyPassword = "secret"
        Dim strMid As String = QueueOutboxMessage("TESTPO")

        Dim intPort As Integer = FreePort()
        Using objServer As Process = StartStandIn("MessageServer", intPort.ToString & " """ & strMailboxes & """", intPort, Nothing)
            Try
                Dim objStation As New TelnetStationClass(TelnetStationType.PostOffice, B2Protocol.B2SessionType.PostOffice, intPort.ToString)
                objStation.strCallsign = "TESTPO"
                objStation.strIPaddress = "127.0.0.1"
                objStation.blnAutoSendMessages = True
                Dim objTelnet As New TelnetMESHBackground(B2Protocol.B2SessionType.PostOffice)
                Dim objSession = Tasks.Task.Run(Function() objTelnet.SendMessageToPostOffice("", objStation, False))
                Assert.True(objSession.Wait(60000), "session did not end")
                objTelnet.Close()
                Assert.Equal("", objSession.Result)
            Finally
                objServer.Kill()
            End Try
        End Using

        Assert.True(File.Exists(Path.Combine(strMailboxes, "K1ABC", strMid & ".b2f")))
        Assert.True(objExpressDatabase.IsMIDInFolder(strMid, "Sent Items"))
        Assert.True(objExpressDatabase.IsMIDInFolder("INBOUND1", "Inbox"))
        Dim objReceived As New Message
        Assert.True(objReceived.GetMessage("INBOUND1"))
        Assert.Equal("Hello from K1ABC", objReceived.Subject)
        Assert.True(File.Exists(Path.Combine(strMyMailbox, "delivered", "INBOUND1.b2f")))
    End Sub

    ' Feeds the lines of a remote station to a calling B2Protocol and collects what it answers.
    Private Class RemoteStation
        Public WithEvents objB2 As B2Protocol
        Public sbdSent As New StringBuilder
        Public blnDisconnect As Boolean

        Public Sub New(strServer As String)
            objB2 = New B2Protocol(B2Protocol.B2SessionType.PostOffice, False)
            objB2.SetCurrentMessageServer(strServer)
            objB2.ResetSession()
            objB2.B2OnConnected("SELSALOR", False)
        End Sub

        Public Sub Lines(ParamArray strLines() As String)
            objB2.B2DataReceived(objLatin1.GetBytes(String.Join(vbCr, strLines) & vbCr))
        End Sub

        Private Sub OnDataToSend(bytData() As Byte) Handles objB2.B2DataToSend
            sbdSent.Append(objLatin1.GetString(bytData))
        End Sub

        Private Sub OnDisconnect(Delay As Integer, Break As Boolean) Handles objB2.B2Disconnect
            blnDisconnect = True
        End Sub
    End Class

    <Fact>
    Public Sub RefusedLoginEndsSessionBeforeAnyProposal()
        Dim strMid As String = QueueOutboxMessage("TESTPO2")
        Dim objRemote As New RemoteStation("TESTPO2")
        objRemote.Lines("*** Secure login failed - account password does not match. - Disconnecting")

        Assert.True(objRemote.blnDisconnect)
        Assert.DoesNotContain("FC EM", objRemote.sbdSent.ToString)
        Assert.True(objExpressDatabase.IsMIDInFolder(strMid, "Outbox"))
    End Sub

    <Fact>
    Public Sub MessageDroppedWithTheLinkStaysInOutbox()
        Dim strMid As String = QueueOutboxMessage("TESTPO3")
        Dim objRemote As New RemoteStation("TESTPO3")
        objRemote.Lines("[TEST-1.0-B2FHM$]", "TEST>")
        Assert.Contains("FC EM " & strMid, objRemote.sbdSent.ToString)

        ' The remote side accepts, the blocks go out, and the link drops before its next command.
        objRemote.Lines("FS +")
        Assert.Contains("Test to K1ABC" & ChrW(0) & "0" & ChrW(0), objRemote.sbdSent.ToString)
        objRemote.objB2.B2OnDisconnected()

        Assert.False(objRemote.objB2.IsConnected)
        Assert.Equal(0, objRemote.objB2.TotalMessagesSent)
        Assert.True(objExpressDatabase.IsMIDInFolder(strMid, "Outbox"))
    End Sub

End Class

Imports System.Diagnostics
Imports System.Text
Imports System.Threading

''' <summary>
''' Messages exported and imported again (one from a personal folder "Ops & Logs"), a received form,
''' a message's flags moved into and out of a global folder, and a B2 message with an attachment sent
''' to the message server stand-in, in a fresh program folder with callsign N0CALL.
''' </summary>
<Collection("Globals")>
Public Class ExportImportTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("ExportImport")
        strCallSigns = "N0CALL"
        strMyPassword = ""
        strGlobalTemplatesDirectory = strExecutionDirectory & "Global Folders\Templates\"
        strStandardTemplatesDirectory = strExecutionDirectory & "Standard Templates\"
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        frmMain.InitializeFolderLists()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgramFolder(strFolder, Nothing, frmMain)
    End Sub

    Private Shared Function NewMessage(strSubject As String, strBody As String) As Message
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = "N0CALL"
            .Source = "N0CALL"
            .Subject = strSubject
            .Body = strBody
        End With
        objMessage.AddAddress("W1AW")
        Return objMessage
    End Function

    <Fact>
    Public Sub ExportedMessageIsImportedAsItWas()
        Dim objMessage As Message = NewMessage("Q&A <net>", "Fish & chips > <bread>")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Inbox", False, True, False)
        Dim strFile As String = strFolder & "/export.xml"
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFile}
            Call New ExportMessages().Export({New ExportMessage With {.strMessageId = objMessage.MessageId, .strFolderType = "Fixed", .strFolder = "Inbox"}}.ToList, True, True)
            Call New ImportMessages().Import()
            Assert.Contains("Number of messages imported = 1", String.Join("; ", objAnswerer.lstShown))
        End Using
        Dim objRead As New Message
        Assert.True(objRead.GetMessage(objMessage.MessageId))
        Assert.Equal("Q&A <net>", objRead.Subject)
        Assert.Equal("Fish & chips > <bread>", objRead.Body)
    End Sub

    <Fact>
    Public Sub ReceivedFormKeepsTheLinesOfAValue()
        Directory.CreateDirectory(strStandardTemplatesDirectory)
        File.WriteAllText(strStandardTemplatesDirectory & "Incident_Viewer.html", "<html><body><p>{incident}</p></body></html>")
        Dim strXml As String = "<?xml version=""1.0""?><SOLRITRA_Express_Form><form_parameters><display_form>Incident_Viewer.html</display_form></form_parameters>" &
            "<variables><incident>Flood at mill" & vbCrLf & "Road closed</incident></variables></SOLRITRA_Express_Form>"
        Assert.Contains("<p>Flood at mill<br>Road closed</p>", File.ReadAllText(New MergeFormVariables().FormToHtmlFile(strXml)))
    End Sub

    <Fact>
    Public Sub MessageFlagsStayInAndOutOfAGlobalFolder()
        objGlobalDatabase.MakeGlobalFolder("Shared")
        Dim objMessage As Message = NewMessage("Net report", "Read once")
        objMessage.DownloadServer = "Telnet:Portland"
        objExpressDatabase.SaveMessage(objMessage, "Inbox", True, True, False)
        Dim strId As String = objMessage.MessageId
        objExpressDatabase.SetMessageUnread(strId, False)
        objExpressDatabase.SetMessageReplied(strId, True)
        objExpressDatabase.SetMessageForwarded(strId, True)
        objExpressDatabase.SetMessageAcknowledged(strId, True)
        objExpressDatabase.SetMessageAttachmentsOpened(strId, True)
        objExpressDatabase.SetMessageSentAck(strId, True)
        objExpressDatabase.SetMessageUploadedToLog(strId, True)

        objExpressDatabase.ChangeFolder(strId, "Shared")
        Assert.True(objGlobalDatabase.IsMIDInFolder(strId, "Shared"))
        AssertFlagsKept(strId, "Shared")
        objExpressDatabase.ChangeFolder(strId, "Saved Items")
        Assert.True(objExpressDatabase.IsMIDInFolder(strId, "Saved Items"))
        AssertFlagsKept(strId, "Saved Items")
    End Sub

    Private Shared Sub AssertFlagsKept(strId As String, strFolder As String)
        Assert.False(objExpressDatabase.MessageUnread(strId), strFolder)
        Assert.True(objExpressDatabase.MessageReplied(strId), strFolder)
        Assert.True(objExpressDatabase.MessageForwarded(strId), strFolder)
        Assert.True(objExpressDatabase.MessageAcknowledged(strId), strFolder)
        Assert.True(objExpressDatabase.MessageAttachmentsOpened(strId), strFolder)
        Assert.True(objExpressDatabase.MessageSentAck(strId), strFolder)
        Assert.True(objExpressDatabase.MessageUploadedToLog(strId), strFolder)
        Assert.Equal("Telnet:Portland", objExpressDatabase.GetDownloadServer(strId))
    End Sub

    <Fact>
    Public Sub PersonalFolderWithAnAmpersandIsImportedUnderItsName()
        objExpressDatabase.MakePersonalFolder("Ops & Logs")
        Dim objMessage As Message = NewMessage("Ops", "Net report")
        objExpressDatabase.SaveMessage(objMessage, "Ops & Logs", True, False, False)
        Dim strFile As String = strFolder & "/export.xml"
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFile}
            ' Archived and deleted, so the import does not find it already there
            Call New ExportMessages().Export({New ExportMessage With {.strMessageId = objMessage.MessageId, .strFolderType = "Personal", .strFolder = "Ops & Logs"}}.ToList, True, True)
            Call New ImportMessages().Import()
            Assert.Contains("Number of messages imported = 1", String.Join("; ", objAnswerer.lstShown))
        End Using
        Assert.True(objExpressDatabase.IsMIDInFolder(objMessage.MessageId, "Ops & Logs"))
        Assert.Equal("Ops & Logs;", objINIFile.GetPersonalFolders())
    End Sub

    <Fact>
    Public Sub B2MessageWithAttachmentEndsWithItsLastLine()
        Dim strMailboxes As String = Path.Combine(strFolder, "mailboxes")
        Directory.CreateDirectory(Path.Combine(strMailboxes, "N0CALL"))
        Dim objMessage As Message = NewMessage("With a file", "See the file")
        objMessage.Attachments.Add(New Attachment With {.FileName = "note.txt", .FileSize = 3, .Image = Encoding.ASCII.GetBytes("ABC")})
        objMessage.RoutingFlag = "L"
        objMessage.MessageServer = "TESTPO"
        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False, False)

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
            Finally
                objServer.Kill()
            End Try
        End Using

        Dim strStored As String = Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(strMailboxes, "W1AW", objMessage.MessageId & ".b2f")))
        Assert.EndsWith(vbCrLf & "ABC" & vbCrLf, strStored, StringComparison.Ordinal)
    End Sub

End Class

''' <summary>
''' A message's flags moved into and out of a global folder, and a personal folder whose name holds
''' "&amp;" exported and imported again, in a fresh program folder with callsign N0CALL.
''' </summary>
<Collection("Globals")>
Public Class MessageFlagsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("MessageFlags")
        strCallSigns = "N0CALL"
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        frmMain.InitializeFolderLists()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgramFolder(strFolder, Nothing, frmMain)
    End Sub

    Private Shared Function NewMessage(strSubject As String) As Message
        Dim objMessage As New Message With {.MessageDate = Date.UtcNow, .Sender = "N0CALL", .Source = "N0CALL", .Subject = strSubject, .Body = "Net report"}
        objMessage.AddAddress("W1AW")
        Return objMessage
    End Function

    <Fact>
    Public Sub FlagsStayInAndOutOfAGlobalFolder()
        objGlobalDatabase.MakeGlobalFolder("Shared")
        Dim objMessage As Message = NewMessage("Flags")
        objExpressDatabase.SaveMessage(objMessage, "Inbox", True, True, False)
        Dim strId As String = objMessage.MessageId
        objExpressDatabase.SetMessageReplied(strId, True)
        objExpressDatabase.SetMessageForwarded(strId, True)
        objExpressDatabase.SetMessageAcknowledged(strId, True)
        objExpressDatabase.SetMessageAttachmentsOpened(strId, True)

        For Each strTarget As String In {"Shared", "Saved Items"}
            objExpressDatabase.ChangeFolder(strId, strTarget)
            Assert.True(objExpressDatabase.IsMIDInFolder(strId, strTarget) OrElse objGlobalDatabase.IsMIDInFolder(strId, strTarget), strTarget)
            Assert.True(objExpressDatabase.MessageReplied(strId), strTarget)
            Assert.True(objExpressDatabase.MessageForwarded(strId), strTarget)
            Assert.True(objExpressDatabase.MessageAcknowledged(strId), strTarget)
            Assert.True(objExpressDatabase.MessageAttachmentsOpened(strId), strTarget)
        Next
    End Sub

    <Fact>
    Public Sub PersonalFolderWithAnAmpersandIsImportedUnderItsName()
        objExpressDatabase.MakePersonalFolder("Ops & Logs")
        Dim objMessage As Message = NewMessage("Ops")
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

End Class

''' <summary>
''' A message is stored as MIME (Message.EncodeMime) and read back from it (Message.DecodeMime).
''' </summary>
<Collection("Globals")>
Public Class MessageMimeTests
    <Fact>
    Public Sub MessageSurvivesMimeRoundTrip()
        Dim objMessage As New Message("TESTMID00001")
        objMessage.Sender = "N0CALL"
        objMessage.AddAddress("W1AW")
        objMessage.Subject = "Test subject"
        objMessage.MessageDate = New Date(2026, 1, 2, 3, 4, 0)
        objMessage.SOLRITRAOriginator = "N0CALL"
        objMessage.Body = "Line one = first" & vbCrLf & "Ligne deux, été" & vbCrLf
        Dim objAttachment As New Attachment
        objAttachment.FileName = "data.bin"
        objAttachment.Image = {0, 1, 2, 255}
        objAttachment.FileSize = 4
        objMessage.Attachments.Add(objAttachment)
        Assert.True(objMessage.EncodeMime())

        Dim objRead As New Message("")
        objRead.Mime = objMessage.Mime
        Assert.True(objRead.DecodeMime())
        Assert.Equal("TESTMID00001", objRead.MessageId)
        Assert.Equal("Test subject", objRead.Subject)
        Assert.Equal("W1AW", objRead.ToAddresses(0))
        Assert.Equal("N0CALL", objRead.SOLRITRAOriginator)
        Assert.Equal(objMessage.Body, objRead.Body)
        Assert.Equal("data.bin", objRead.Attachments(0).FileName)
        Assert.Equal(New Byte() {0, 1, 2, 255}, objRead.Attachments(0).Image)
    End Sub
End Class

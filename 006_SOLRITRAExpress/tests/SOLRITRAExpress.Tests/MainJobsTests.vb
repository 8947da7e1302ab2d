''' <summary>
''' The main window's jobs, run in a fresh program folder with callsign N0CALL. The web services
''' setting points at a closed port of this machine, so no server is reached.
''' </summary>
<Collection("Globals")>
Public Class MainJobsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("MainJobs")
        strGlobalTemplatesDirectory = strExecutionDirectory & "Global Folders\Templates\"
        strStandardTemplatesDirectory = strExecutionDirectory & "Standard Templates\"
        frmMain = New Main
        objMain = frmMain
        frmMain.InitializeFolderLists()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgramFolder(strFolder, Nothing, frmMain)
    End Sub

    Private Function FindControl(Of T As System.Windows.Forms.Control)(strName As String) As T
        Return DirectCast(frmMain.Controls.Find(strName, True)(0), T)
    End Function

    Private Function PostToOutbox(strSubject As String) As String
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strMyCallsign
            .Source = strMyCallsign
            .Subject = strSubject
            .Body = "Test body"
        End With
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        frmMain.MessageSent()
        Return objMessage.MessageId
    End Function

    ' The refusal shows a message box over dlgRefusing; close it as soon as it appears. Stop the
    ' timer returned once the refusal is over.
    Private Function CloseMessageBoxesOf(dlgRefusing As System.Windows.Forms.Form) As System.Windows.Forms.Timer
        Dim tmrClose As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmrClose.Tick, Sub()
                                      For Each frmOpen As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
                                          If frmOpen IsNot dlgRefusing AndAlso frmOpen IsNot frmMain Then frmOpen.Close()
                                      Next
                                  End Sub
        tmrClose.Start()
        Return tmrClose
    End Function

    Private Sub SelectOnly(strMessageId As String)
        Dim grdList As System.Windows.Forms.DataGridView = FindControl(Of System.Windows.Forms.DataGridView)("grdMessageList")
        For Each objRow As System.Windows.Forms.DataGridViewRow In grdList.Rows
            objRow.Selected = CStr(objRow.Cells("MessageID").Value) = strMessageId
        Next
    End Sub

    <Fact>
    Public Sub ComposedMessageIsPostedToOutbox()
        Dim strId As String = PostToOutbox("Posted")

        Assert.Equal(1, objExpressDatabase.CheckPendingOutboundMessages())
        Assert.Equal("Outbox (1)", FindControl(Of System.Windows.Forms.ListBox)("lstFixedFolders").Items(2).ToString)
        frmMain.DisplayFolder("Outbox (1)")
        Dim grdList As System.Windows.Forms.DataGridView = FindControl(Of System.Windows.Forms.DataGridView)("grdMessageList")
        Assert.Equal(1, grdList.Rows.Count)
        Assert.Equal(strId, CStr(grdList.Rows(0).Cells("MessageID").Value))
        Assert.Equal("Posted", CStr(grdList.Rows(0).Cells("Subject").Value))
    End Sub

    <Fact>
    Public Sub MessageMovesToSavedItemsAndIsDeleted()
        Dim strId As String = PostToOutbox("Move me")
        frmMain.DisplayFolder("Outbox")
        SelectOnly(strId)
        Dim mnuSelection As System.Windows.Forms.ContextMenuStrip = FindControl(Of System.Windows.Forms.DataGridView)("grdMessageList").ContextMenuStrip
        mnuSelection.Items("mnuMoveToSaved").PerformClick()

        Assert.True(objExpressDatabase.IsMIDInFolder(strId, "Saved Items"))
        Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
        Assert.Equal("Outbox", FindControl(Of System.Windows.Forms.ListBox)("lstFixedFolders").Items(2).ToString)

        frmMain.DisplayFolder("Saved Items")
        SelectOnly(strId)
        mnuSelection.Items("mnuMoveToDeleted").PerformClick()
        Assert.True(objExpressDatabase.IsMIDInFolder(strId, "Deleted Items"))
    End Sub

    <Fact>
    Public Sub ReplyAndForwardMarkTheOriginal()
        Dim strId As String = PostToOutbox("Original")

        Dim dlgReply As New MessageEditor
        dlgReply.ReplyToSender(strId)
        Assert.StartsWith("Re:", dlgReply.Controls.Find("txtSubject", True)(0).Text)
        dlgReply.Dispose()
        Assert.True(objExpressDatabase.MessageReplied(strId))

        Dim dlgForward As New MessageEditor
        dlgForward.ForwardMessage(strId, False)
        Assert.StartsWith("Fw:", dlgForward.Controls.Find("txtSubject", True)(0).Text, StringComparison.OrdinalIgnoreCase)
        dlgForward.Dispose()
        Assert.True(objExpressDatabase.MessageForwarded(strId))
    End Sub

    <Fact>
    Public Sub ContactsAndGroupAddressesAreSavedAndReadBack()
        objExpressDatabase.AddContact(New ContactEntry With {.strContact = "w1aw", .strName = "Club"})
        objExpressDatabase.SaveContacts()
        File.WriteAllText(strDataDirectory & "Group Addresses.txt", "NET1 W1AW K1ABC" & vbCrLf)
        objExpressDatabase.Close()

        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize("N0CALL")
        Assert.NotNull(objExpressDatabase.FindContact("CLUB"))
        Assert.True(objExpressDatabase.IsGroupAddress("NET1"))
        Assert.Contains("K1ABC", objExpressDatabase.GetGroupAddresses("NET1"))
        frmMain.DisplayContacts()
        Assert.True(FindControl(Of System.Windows.Forms.ListBox)("lstContacts").Items.Contains("CLUB"))
    End Sub

    <Fact>
    Public Sub PersonalFolderIsAddedAndRemoved()
        objExpressDatabase.MakePersonalFolder("Nets")
        frmMain.InitializeFolderLists()
        Assert.True(objExpressDatabase.IsPersonalFolder("Nets"))
        Assert.True(FindControl(Of System.Windows.Forms.ListBox)("lstPersonalFolders").Items.Contains("Nets"))

        Dim strId As String = PostToOutbox("Net report")
        objExpressDatabase.ChangeFolder(strId, "Nets")
        objExpressDatabase.RemoveFolderEntries("Nets")
        Assert.True(objExpressDatabase.IsMIDInFolder(strId, "Deleted Items"))
    End Sub

    <Fact>
    Public Sub TemplateIsApplied()
        File.WriteAllText(strExecutionDirectory & "N0CALL\Templates\Checkin.txt", "To: NET1" & vbCrLf & "Subj: Check-in <msgsender>" & vbCrLf & "Msg:" & vbCrLf & "Hello" & vbCrLf)
        Dim objTemplate As New Template(New MessageEditor)
        Dim objArgs As New Template.TemplateReadArgs With {.strTemplateFile = "Checkin", .strMsgSender = "N0CALL"}

        Assert.True(objTemplate.ReadTemplate(objArgs))
        Assert.Equal("Check-in N0CALL", objTemplate.strSubject.Trim)
        Assert.Contains("NET1", objTemplate.strTo)
        Assert.Contains("Hello", objTemplate.strMessage)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("NOT A CALL")>
    Public Sub SetupRefusesEmptyOrInvalidCallsign(strCallsign As String)
        Dim dlgSetup As New SiteProperties(True)
        dlgSetup.Show()
        For Each objControl As System.Windows.Forms.Control In dlgSetup.Controls
            If TypeOf objControl Is System.Windows.Forms.TextBox Then
                objControl.Text = strCallsign
                Exit For
            End If
        Next
        Dim tmrClose As System.Windows.Forms.Timer = CloseMessageBoxesOf(dlgSetup)
        strMyCallsign = "N0CALL"
        dlgSetup.AcceptButton.PerformClick()
        tmrClose.Stop()

        Assert.NotEqual(System.Windows.Forms.DialogResult.OK, dlgSetup.DialogResult)
        Assert.Equal("N0CALL", strMyCallsign)
        dlgSetup.Dispose()
    End Sub

    <Fact>
    Public Sub RemovedContactStaysRemovedAfterClose()
        objExpressDatabase.AddContact(New ContactEntry With {.strContact = "w1aw", .strName = "Club"})
        objExpressDatabase.SaveContacts()
        objExpressDatabase.RemoveContact("Club")
        objExpressDatabase.Close()

        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize("N0CALL")
        Assert.Null(objExpressDatabase.FindContact("CLUB"))
    End Sub

    <Fact>
    Public Sub RegisterChangeIsWrittenAtCloseAfterAFailedWrite()
        Dim strId As String = PostToOutbox("Kept")
        objExpressDatabase.ChangeFolder(strId, "Saved Items", False)
        ' A folder in the place of Registry.txt makes the write fail
        File.Delete(strDataDirectory & "Registry.txt")
        Directory.CreateDirectory(strDataDirectory & "Registry.txt")
        objExpressDatabase.WriteRegistry("Test")
        Directory.Delete(strDataDirectory & "Registry.txt")
        objExpressDatabase.Close()

        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize("N0CALL")
        Assert.True(objExpressDatabase.IsMIDInFolder(strId, "Saved Items"))
    End Sub

    ' Propagation parameters saved with a whole-number field emptied: the dialog stays open and
    ' neither the globals nor the settings file change.
    <Fact>
    Public Sub PropagationParametersWithAnEmptyFieldSaveNothing()
        intRFpower = 50
        Dim objError As Exception = Nothing
        Dim blnStayedOpen As Boolean
        Dim tmrDialog As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmrDialog.Tick, Sub()
                                       Dim dlgProp As DialogPropParameters = System.Windows.Forms.Application.OpenForms.OfType(Of DialogPropParameters).FirstOrDefault
                                       If dlgProp Is Nothing Then Return
                                       tmrDialog.Stop()
                                       dlgProp.txtRFPower.Text = "75"
                                       dlgProp.txtManmadeNoise.Text = ""
                                       Dim tmrClose As System.Windows.Forms.Timer = CloseMessageBoxesOf(dlgProp)
                                       Try
                                           dlgProp.btnSave.PerformClick()
                                       Catch ex As Exception
                                           objError = ex
                                       End Try
                                       tmrClose.Stop()
                                       blnStayedOpen = dlgProp.Visible
                                       dlgProp.Close()
                                   End Sub
        tmrDialog.Start()
        frmMain.mnuSetPropParameters.PerformClick()

        Assert.Null(objError)
        Assert.True(blnStayedOpen)
        Assert.Equal(50, intRFpower)
        Assert.Equal(-1, objINIFile.GetInteger("Propagation", "Power", -1))
    End Sub

End Class

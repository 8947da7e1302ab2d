''' <summary>
''' Templates read from their full path, the maps of a message's origin and of a form report, and
''' the default channel files, run in a fresh program folder with callsign N0CALL.
''' </summary>
<Collection("Globals")>
Public Class TemplatesMapsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("TemplatesMaps")
        strCallSigns = "N0CALL"
        strMyGridSquare = "FN31PR"
        strGlobalTemplatesDirectory = strExecutionDirectory & "Global Folders\Templates\"
        strStandardTemplatesDirectory = strExecutionDirectory & "Standard Templates\"
        objFormData = New FormData
        frmMain = New Main
        objMain = frmMain
        frmMain.InitializeFolderLists()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgramFolder(strFolder, Nothing, frmMain)
    End Sub

    <Fact>
    Public Sub DefaultTemplateFillsTheNewMessage()
        ' The template settings keep the full path the template list gives
        Dim strTemplate As String = strExecutionDirectory & "N0CALL\Templates\Checkin.txt"
        File.WriteAllText(strTemplate, "Subj: Check-in <msgsender>" & vbCrLf & "Msg:" & vbCrLf & "Hello" & vbCrLf)
        objINIFile.WriteString("N0CALL", "Default template", strTemplate)
        objINIFile.WriteBoolean("N0CALL", "Enable default template", True)

        Dim dlgMessage As New MessageEditor
        dlgMessage.NewMessage("")
        Assert.Equal("Check-in N0CALL", dlgMessage.txtSubject.Text)
        dlgMessage.Dispose()
    End Sub

    <Fact>
    Public Sub MessageOriginAndFormReportMapsShowTheirPins()
        Directory.CreateDirectory(strExecutionDirectory & "MapCache")
        Dim objMessage As New Message With {.MessageDate = Date.UtcNow, .Sender = "W1AW", .Source = "W1AW", .Subject = "Damage", .Body = "Roof", .Location = "41-30.00N 072-30.00W (GPS)"}
        objMessage.AddAddress("N0CALL")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Inbox", False, True, False)
        frmMain.DisplayFolder("Inbox")
        frmMain.grdMessageList.Rows(0).Selected = True
        Assert.Equal(1, ShownPins(AddressOf frmMain.tsbShowMessageMap.PerformClick))

        Assert.True(objFormData.ParseFormDataFile(objMessage, "MapFileName=Damage" & vbCrLf & "Latitude=41.5" & vbCrLf & "Longitude=-72.5" & vbCrLf))
        Dim dlgReport As New DialogFormDataReport
        dlgReport.Show()
        dlgReport.cmbFormName.Text = "Damage"
        Assert.Equal(1, ShownPins(AddressOf dlgReport.btnDisplayMap.PerformClick))
        dlgReport.Dispose()
    End Sub

    <Fact>
    Public Sub DefaultChannelFilesAreMadeWithNoMarsOrSharesCode()
        ' The menu item's call, with the channel data in place and no web services reached
        For Each strFile As String In {"SOLRITRA Channels.dat", "MPS Available.dat", "SELSALOR Catalog.txt"}
            File.WriteAllText(strDataDirectory & strFile, "")
        Next
        Assert.Equal("Created " & strExecutionDirectory & "Def_SOLRITRA_Channels_Ham.zip", MakeDefaultSOLRITRAChannelsFile("PUBLIC"))
    End Sub

    ' Runs the click and counts the pins of the map it opens, then closes the map
    Private Function ShownPins(actClick As Action) As Integer
        Dim intPins As Integer = -1
        Dim tmrPerson As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmrPerson.Tick, Sub()
                                       For Each objMap As FormDataGMap In System.Windows.Forms.Application.OpenForms.OfType(Of FormDataGMap).ToList
                                           intPins = objMap.map.Overlays.Sum(Function(o) o.Markers.Count)
                                           objMap.Close()
                                       Next
                                   End Sub
        tmrPerson.Start()
        actClick()
        tmrPerson.Dispose()
        Return intPins
    End Function

End Class

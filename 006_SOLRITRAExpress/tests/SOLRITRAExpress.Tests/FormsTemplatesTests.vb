''' <summary>
''' Templates, HTML forms, form data reports and their maps, import/export, backups and the default
''' channel files, run in a fresh program folder with callsign N0CALL. Each dialog the program opens
''' is answered by ModalAnswerer as a person would: it enters the file name and goes on, or answers a
''' message box OK and keeps its text.
''' </summary>
<Collection("Globals")>
Public Class FormsTemplatesTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("FormsTemplates")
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

    Private Function SaveInboxMessage(strSubject As String) As Message
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = "W1AW"
            .Source = "W1AW"
            .Subject = strSubject
            .Body = "Body of " & strSubject
        End With
        objMessage.AddAddress("N0CALL")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Inbox", False, True, False)
        Return objMessage
    End Function

    <Fact>
    Public Sub FormPostedFillsTemplateAndItsXmlFillsTheReply()
        Dim strTemplates As String = strExecutionDirectory & "N0CALL\Templates\"
        Directory.CreateDirectory(strTemplates)
        File.WriteAllText(strTemplates & "Incident.html", "<html><body><form method=""post"" enctype=""multipart/form-data"" action=""http://{FormServer}:{FormPort}"">" &
            "<input name=""incident""><input type=""submit"" name=""Submit"" value=""Submit""></form></body></html>")
        File.WriteAllText(strTemplates & "Incident.txt", "Form: Incident.html, Incident_Viewer.html" & vbCrLf & "To: <msgto>" & vbCrLf &
            "Subj: Incident <incident>" & vbCrLf & "Msg:" & vbCrLf & "Incident <incident> from <msgsender>" & vbCrLf)
        File.WriteAllText(strTemplates & "Reply.txt", "Subj: Re: <incident>" & vbCrLf & "Msg:" & vbCrLf & "Seen <incident>, <report>" & vbCrLf)
        ' The desktop's opener does nothing here: the thread below is the person at the browser
        File.WriteAllText(strFolder & "/xdg-open", "#!/bin/sh" & vbLf & "exit 0" & vbLf)
        Process.Start("chmod", "+x " & strFolder & "/xdg-open").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", strFolder & ":" & Environment.GetEnvironmentVariable("PATH"))
        strFormServer = "127.0.0.1"
        strFormPort = FreePort().ToString

        ' The browser stands apart: it posts the filled form as soon as the listener answers
        Dim thrBrowser As New Threading.Thread(Sub() PostForm("--b1" & vbCrLf & "Content-Disposition: form-data; name=""incident""" & vbCrLf & vbCrLf &
            "Flood at mill" & vbCrLf & "--b1" & vbCrLf & "Content-Disposition: form-data; name=""Submit""" & vbCrLf & vbCrLf & "Submit" & vbCrLf & "--b1--" & vbCrLf))
        thrBrowser.IsBackground = True
        thrBrowser.Start()

        Dim objTemplate As New Template(Nothing)
        Using objAnswerer As New ModalAnswerer
            Assert.True(objTemplate.ReadTemplate(New Template.TemplateReadArgs With {.strTemplateFile = "Incident", .strMsgTo = "W1AW", .strMsgSender = "N0CALL"}), String.Join("; ", objAnswerer.lstShown))
        End Using
        Assert.Equal("W1AW", objTemplate.strTo)
        Assert.Equal("Incident Flood at mill", objTemplate.strSubject)
        Assert.StartsWith("Incident Flood at mill from N0CALL", objTemplate.strMessage)

        ' The attached form XML, given back as a received form, fills the reply template's tags
        Dim strXml As String = File.ReadAllText(objTemplate.strAttachments)
        Assert.Contains("<display_form>Incident_Viewer.html</display_form>", strXml)
        strXml = strXml.Replace("</variables>", "<report>all clear</report></variables>")
        Dim objReply As New Template(Nothing)
        Assert.True(objReply.ReadTemplate(New Template.TemplateReadArgs With {.strTemplateFile = "Reply", .strMsgReceivedXML = strXml}))
        Assert.Equal("Re: Flood at mill", objReply.strSubject)
        Assert.StartsWith("Seen Flood at mill, all clear", objReply.strMessage)
    End Sub

    <Fact>
    Public Sub ReceivedFormIsFilledAsHtmlAndPdf()
        Directory.CreateDirectory(strStandardTemplatesDirectory)
        File.WriteAllText(strStandardTemplatesDirectory & "Incident_Viewer.html", "<html><body><p>Incident: {incident}</p></body></html>")
        Dim strXml As String = "<?xml version=""1.0""?><SOLRITRA_Express_Form><form_parameters><display_form>Incident_Viewer.html</display_form></form_parameters>" &
            "<variables><incident>Flood at mill</incident></variables></SOLRITRA_Express_Form>"

        Dim objForm As New MergeFormVariables
        Assert.Contains("<p>Incident: Flood at mill</p>", File.ReadAllText(objForm.FormToHtmlFile(strXml)))
        Dim bytPdf() As Byte = objForm.ConvertFormToPdf("SOLRITRA_Express_Form_Incident_Viewer.xml", strXml)
        Assert.Equal("", objForm.LastError)
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(bytPdf, 0, 4))
        Assert.Equal("Form_Incident.pdf", objForm.PdfFileName)

        Assert.Null(objForm.FormToHtmlFile("<SOLRITRA_Express_Form><variables/></SOLRITRA_Express_Form>"))
        Assert.Equal("The form data XML file is missing the form_parameters section", objForm.LastError)
    End Sub

    <Fact>
    Public Sub TemplateIsAddedAppliedAndRemoved()
        Dim frmManager As New TemplateManager(False)
        frmManager.Show()

        ' The person names the new template for this callsign, types it and saves it
        Dim tmrPerson As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmrPerson.Tick, Sub()
                                       For Each objAdd As AddTemplate In System.Windows.Forms.Application.OpenForms.OfType(Of AddTemplate).ToList
                                           objAdd.txtFileName.Text = "Net Check"
                                           objAdd.rbLocalTemplate.Checked = True
                                           objAdd.BeginInvoke(New Action(AddressOf objAdd.btnCreate.PerformClick))
                                       Next
                                       For Each objEditor As TemplateEditor In System.Windows.Forms.Application.OpenForms.OfType(Of TemplateEditor).ToList
                                           If objEditor.txtTemplateName.Text = "" Then Continue For
                                           objEditor.txtTemplate.Text = "Subj: Net check <callsign>" & vbCrLf & "Msg:" & vbCrLf & "Checking in from <gridsquare>" & vbCrLf
                                           objEditor.BeginInvoke(New Action(AddressOf objEditor.mnuSave.PerformClick))
                                       Next
                                   End Sub
        tmrPerson.Start()
        frmManager.mnuAdd.PerformClick()
        tmrPerson.Dispose()

        Dim strFile As String = strExecutionDirectory & "N0CALL\Templates\Net Check.txt"
        Assert.True(File.Exists(strFile))
        Dim objTemplate As New Template(Nothing)
        Assert.True(objTemplate.ReadTemplate(New Template.TemplateReadArgs With {.strTemplateFile = "Net Check"}))
        Assert.Equal("Net check N0CALL", objTemplate.strSubject)
        Assert.StartsWith("Checking in from FN31PR", objTemplate.strMessage)

        frmManager.tvTemplates.SelectedNode = frmManager.tvTemplates.Nodes(2).Nodes(0)
        Using objAnswerer As New ModalAnswerer
            frmManager.mnuRemove.PerformClick()
            Assert.Equal({"Remove template Net Check.txt"}, objAnswerer.lstShown.ToArray)
        End Using
        Assert.False(File.Exists(strFile))
        Assert.Equal(0, frmManager.tvTemplates.Nodes(2).Nodes.Count)
        frmManager.Dispose()
    End Sub

    <Fact>
    Public Sub MissingTemplateIsReportedAndNothingIsFilled()
        Dim objTemplate As New Template(Nothing)
        Using objAnswerer As New ModalAnswerer
            Assert.False(objTemplate.ReadTemplate(New Template.TemplateReadArgs With {.strTemplateFile = "No Such Template"}))
            Assert.Contains("Unable to open template file: No Such Template", String.Join("; ", objAnswerer.lstShown))
        End Using
        Assert.Equal("", objTemplate.strSubject)
    End Sub

    <Fact>
    Public Sub ReceivedFormDataIsWrittenAsCsvAndKml()
        Dim objMessage As Message = SaveInboxMessage("Damage report")
        Assert.True(objFormData.ParseFormDataFile(objMessage, "MapFileName=Damage" & vbCrLf & "Latitude=41.5" & vbCrLf & "Longitude=-72.5" & vbCrLf &
            "Damage:M:None,Light,Heavy=Heavy" & vbCrLf))

        Dim frmReport As New DialogFormDataReport
        frmReport.Show()
        Assert.Contains("Damage", frmReport.cmbFormName.Items.Cast(Of String))
        frmReport.cmbFormName.Text = "Damage"
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFolder & "/damage.csv"}
            frmReport.btnGenerateCSV.PerformClick()
            objAnswerer.strFileName = strFolder & "/damage.kml"
            frmReport.btnGenerateKML.PerformClick()
            Assert.Equal({"1 records were written to " & strFolder & "/damage.csv", "1 records were written to " & strFolder & "/damage.kml"}, objAnswerer.lstShown.ToArray)
        End Using
        ' Disposed rather than closed: closing brings the main window forward, which starts it
        frmReport.Dispose()

        Dim strCsv() As String = File.ReadAllLines(strFolder & "/damage.csv")
        Assert.Contains("Damage", strCsv(0))
        Assert.Contains(objMessage.MessageId, strCsv(1))
        Assert.Contains("Heavy", strCsv(1))
        Dim objKml As New Xml.XmlDocument
        objKml.Load(strFolder & "/damage.kml")
        Assert.Contains("-72.5", objKml.GetElementsByTagName("coordinates")(0).InnerText)
    End Sub

    <Fact>
    Public Sub Ics309LogIsWrittenAsPdfAndCsv()
        SaveInboxMessage("Shelter status")
        Dim frm309 As New DialogGenerate309
        frm309.Show()
        frm309.txtOutputPdfFile.Text = strFolder & "/ics309.pdf"
        frm309.chkIncludeInbox.Checked = True
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFolder & "/ics309.csv"}
            frm309.btnGenerate309.PerformClick()
            frm309.btnGenerateCSV.PerformClick()
            Assert.Equal({"The 309 pdf file was written to " & strFolder & "/ics309.pdf", "The CSV file with 1 entries was written to " & strFolder & "/ics309.csv"}, objAnswerer.lstShown.ToArray)
        End Using
        frm309.Close()
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(strFolder & "/ics309.pdf"), 0, 4))
        Assert.Contains("Shelter status", File.ReadAllText(strFolder & "/ics309.csv"))
    End Sub

    <Fact>
    Public Sub ExportedMessagesAreImportedBack()
        Dim objMessage As Message = SaveInboxMessage("Export me")
        Dim strFile As String = strFolder & "/export.xml"
        Dim lstExport As New List(Of ExportMessage) From {New ExportMessage With {.strMessageId = objMessage.MessageId, .strFolderType = "Personal", .strFolder = "Kept", .dttDate = Date.UtcNow}}
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFile}
            Call New ExportMessages().Export(lstExport, True, True)
            Assert.False(objExpressDatabase.MessageInRegister(objMessage.MessageId))

            Call New ImportMessages().Import()
            Assert.Contains("Number of messages imported = 1", String.Join("; ", objAnswerer.lstShown))
        End Using
        Assert.True(objExpressDatabase.MessageInRegister(objMessage.MessageId))
        Dim objRead As New Message
        objRead.Mime = objExpressDatabase.GetMime(objMessage.MessageId)
        Assert.True(objRead.DecodeMime())
        Assert.Equal("Export me", objRead.Subject)
    End Sub

    <Fact>
    Public Sub ImportOfBadXmlIsRefused()
        Dim strFile As String = strFolder & "/bad.xml"
        File.WriteAllText(strFile, "<SOLRITRA_Express_Message_Export><message_list></message_list></SOLRITRA_Express_Message_Export>")
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFile}
            Call New ImportMessages().Import()
            Assert.Equal({"Unable to find export_parameters section of xml file"}, objAnswerer.lstShown.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ExportedContactsAreImportedBack()
        objExpressDatabase.AddContact(New ContactEntry With {.strName = "Ann", .strContact = "W1AW", .strNotes = "club"})
        Dim strFile As String = strFolder & "/contacts.txt"
        Dim frmContacts As New Contacts
        frmContacts.Show()
        Using objAnswerer As New ModalAnswerer With {.strFileName = strFile}
            frmContacts.mnuExportContacts.PerformClick()
            objExpressDatabase.RemoveContact("Ann")
            frmContacts.mnuImportContacts.PerformClick()
            Assert.Equal({"1 contacts were exported to " & strFile, "1 new contacts were added." & vbCrLf & "0 duplicate entries were ignored." & vbCrLf & "0 invalid entries were discarded."}, objAnswerer.lstShown.ToArray)
        End Using
        frmContacts.Close()
        Dim objContact As ContactEntry = objExpressDatabase.FindContact("Ann")
        Assert.Equal("W1AW", objContact.strContact)
        Assert.Equal("club", objContact.strNotes)
    End Sub

    <Fact>
    Public Sub BackupIsRestored()
        Dim objMessage As Message = SaveInboxMessage("Keep me")
        objExpressDatabase.WriteRegistry("Test")
        Dim dttBackup As New Date(2026, 3, 4, 5, 6, 7)
        Assert.True(objExpressDatabase.BackupDatabases(dttBackup))
        Assert.Equal({"20260304050607"}, objExpressDatabase.SetupRestoreDates().ToArray)

        Dim strRegistry As String = strDataDirectory & "Registry.txt"
        Dim strSaved As String = File.ReadAllText(strRegistry)
        File.WriteAllText(strRegistry, "")
        Dim strMime As String = strMessagesDirectory & objMessage.MessageId & ".mime"
        File.Delete(strMime)

        Assert.True(objExpressDatabase.RestoreDatabases("20260304050607"))
        Assert.Equal(strSaved, File.ReadAllText(strRegistry))
        Assert.True(objExpressDatabase.RestoreMessages("20260304050607"))
        Assert.True(File.Exists(strMime))
    End Sub

    <Fact>
    Public Sub PathQualityFromTheChannelListOfTheWebServices()
        File.WriteAllText(strFolder & "/channels.txt", "W1AW|FN31PR|7103500|50|00-23|PUBLIC" & vbLf & "K1ABC|FN42AA|14105000|21|00-23|PUBLIC" & vbLf &
            "K2XYZ|FN20AA|145050000|50|00-23|PUBLIC" & vbLf & "K3EM|FM19AA|3585000|50|00-23|EMCOMM" & vbLf)
        Using objServer As Process = StartWebServices(strFolder)
            Try
                strServiceCodes = "PUBLIC"
                Assert.True(New UpdatePropagation().DoUpdate())
            Finally
                objServer.Kill()
            End Try
        End Using

        ' The HF public channels are kept; without the prediction library no path indices are written
        Dim strChannels() As String = File.ReadAllLines(strDataDirectory & "SOLRITRA Channels.dat")
        Assert.Equal({"W1AW|FN31PR|7103500|50|00-23|PUBLIC", "K1ABC|FN42AA|14105000|21|00-23|PUBLIC"}, strChannels)
        Assert.False(File.Exists(strDataDirectory & "SOLRITRA Path Indices.dat"))
        Assert.Equal(-1, LookupChannelPathQuality("K1ABC", "14105"))

        ' Indices as the prediction writes them: the distant gateway's quality for this hour, the near one by frequency
        File.WriteAllText(strDataDirectory & "SOLRITRA Path Indices.dat", "FN42AA.14105000" & vbTab & String.Join("|", Enumerable.Range(0, 24).Select(Function(h) h.ToString & ";50")) & vbCrLf)
        ResetPathQualityIndices()
        Assert.Equal(Date.UtcNow.Hour, LookupChannelPathQuality("K1ABC", "14105"))
        Assert.Equal(96, LookupChannelPathQuality("W1AW", "7103.5"))

        ' A blank line in the channel list ends no reading: the gateway after it keeps its quality
        File.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", "W1AW|FN31PR|7103500|50|00-23|PUBLIC" & vbCrLf & vbCrLf & "K1ABC|FN42AA|14105000|21|00-23|PUBLIC" & vbCrLf)
        ResetCallsignToGridSquare()
        Assert.Equal(Date.UtcNow.Hour, LookupChannelPathQuality("K1ABC", "14105"))
    End Sub

    <Fact>
    Public Sub MapReturnsTheChosenChannel()
        File.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", "W1AW|FN31PR|7103500|50|00-23|PUBLIC" & vbCrLf & "K1ABC|FN42AA|14105000|50|00-23|PUBLIC" & vbCrLf)
        Directory.CreateDirectory(strExecutionDirectory & "MapCache")
        strServiceCodes = "PUBLIC"
        ResetCallsignToGridSquare()
        ResetPathQualityIndices()

        ' The person waits for the map to show the station's channels and selects the first
        Dim tmrPerson As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmrPerson.Tick, Sub()
                                       For Each objMap As RMSGMap In System.Windows.Forms.Application.OpenForms.OfType(Of RMSGMap).ToList
                                           If objMap.cmbChannels.Text <> "" Then objMap.BeginInvoke(New Action(AddressOf objMap.btnSelectChannel.PerformClick))
                                       Next
                                   End Sub
        tmrPerson.Start()
        Dim objChannel As HFChannel = ShowSOLRITRAMap("SOLRITRA Map", False, "50", "K1ABC")
        tmrPerson.Dispose()

        Assert.Equal("K1ABC", objChannel.Callsign)
        Assert.Equal(14105000, objChannel.Frequency)
        Assert.Equal(RangeAndBearing("FN31PR", "FN42AA").intRange, objChannel.Range)
    End Sub

    <Fact>
    Public Sub StandardFormsAreUpdatedFromTheUpdateServer()
        Dim strUpdates As String = strFolder & "/updates"
        Directory.CreateDirectory(strUpdates)
        Using objZip As New Ionic.Zip.ZipFile
            objZip.AddEntry("Standard_Forms_Version.dat", "1.0.0.5" & vbCrLf)
            objZip.AddEntry("ICS Forms/ICS213.txt", "Subj: ICS 213" & vbCrLf)
            objZip.Save(strUpdates & "/Standard_Forms_0-0-0-0_1-0-0-5.zip")
        End Using
        Dim strVersionFile As String = strStandardTemplatesDirectory & "Standard_Forms_Version.dat"
        strStandardFormsVersion = ""
        Dim intHandle As IntPtr = frmMain.Handle

        Dim objUpdate As New StandardFormsUpdate
        Using objServer As Process = StartWebServices(strUpdates), objAnswerer As New ModalAnswerer
            Try
                Dim thrUpdate As New Threading.Thread(AddressOf objUpdate.MainLoop) With {.IsBackground = True}
                thrUpdate.Start()
                Dim dttGiveUp As Date = Date.UtcNow.AddSeconds(30)
                While strStandardFormsVersion <> "1.0.0.5" AndAlso Date.UtcNow < dttGiveUp
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(20)
                End While
            Finally
                objUpdate.Close()
                objServer.Kill()
            End Try
        End Using
        Assert.Equal("1.0.0.5", strStandardFormsVersion)
        Assert.Equal("1.0.0.5", DetermineStandardFormsVersion())
        Assert.True(File.Exists(strStandardTemplatesDirectory & "ICS Forms/ICS213.txt"))
    End Sub

    <Fact>
    Public Sub ProgramUpdateIsInstalledFromTheUpdateServer()
        Dim strUpdates As String = strFolder & "/updates"
        Directory.CreateDirectory(strUpdates)
        Using objZip As New Ionic.Zip.ZipFile
            objZip.AddEntry("Target.dat", "Help.txt?Docs ; the new help" & vbCrLf & "<restart>" & vbCrLf)
            objZip.AddEntry("Help.txt", "new help")
            objZip.Save(strUpdates & "/SOLRITRA Express_0-0-0-0_99-0-0-0.zip")
        End Using
        Dim intHandle As IntPtr = frmMain.Handle
        blnAutoupdateRestart = False

        Using objServer As Process = StartWebServices(strUpdates), objAnswerer As New ModalAnswerer
            Dim objUpdate As New Autoupdate(False)
            Try
                objUpdate.SetAutoudateCheckInterval(0)
                Dim dttGiveUp As Date = Date.UtcNow.AddSeconds(30)
                While Not blnAutoupdateRestart AndAlso Date.UtcNow < dttGiveUp
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(20)
                End While
            Finally
                objUpdate.Close()
                objServer.Kill()
            End Try
        End Using
        Assert.True(blnAutoupdateRestart)
        Assert.Equal("new help", File.ReadAllText(strExecutionDirectory & "Docs/Help.txt"))
        Assert.False(Directory.Exists(strExecutionDirectory & "Autoupdate"))
    End Sub

    <Fact>
    Public Sub ProgramUpdateThatCannotBeUnpackedDoesNotRestart()
        Dim strUpdates As String = strFolder & "/updates"
        Directory.CreateDirectory(strUpdates)
        File.WriteAllText(strUpdates & "/SOLRITRA Express_0-0-0-0_99-0-0-0.zip", "not a zip")
        Dim intHandle As IntPtr = frmMain.Handle
        blnAutoupdateRestart = False

        Using objServer As Process = StartWebServices(strUpdates), objAnswerer As New ModalAnswerer
            Dim objUpdate As New Autoupdate(False)
            Try
                objUpdate.SetAutoudateCheckInterval(0)
                Assert.True(WaitFor(Function() Directory.GetFiles(strLogsDirectory, "* Autoupdate *.log").Any(Function(f) File.ReadAllText(f).Contains("Autoupdate check is finished")), 30))
                WaitFor(Function() blnAutoupdateRestart, 3)
            Finally
                objUpdate.Close()
                objServer.Kill()
            End Try
        End Using
        Assert.False(blnAutoupdateRestart)
    End Sub

    <Fact>
    Public Sub UsageStatisticsAreReportedToTheWebServices()
        strMyPassword = "secret"
        strServiceCodes = "PUBLIC"
        objUsageStats = New UsageStats
        objUsageStats.CountConnectionCMS()
        objUsageStats.CountIncomingCMS()
        objUsageStats.CountIncomingCMS()
        objUsageStats.WriteStats()

        ' The next start reads the counts back and reports them
        objUsageStats = New UsageStats
        Dim strReported As String
        Using objServer As Process = StartWebServices(strFolder)
            Try
                objUsageStats.ReadStatistics("")
                strReported = objSELSALORInterop.GetNetworkParameter("N0CALL", "secret", "ExpressUsage")
            Finally
                objServer.Kill()
            End Try
        End Using
        Dim strMonth As String = strReported.Split(";"c)(Date.UtcNow.Month - 1)
        Assert.Equal(Date.UtcNow.Year.ToString & ":0|1|0|0|0|2|0|0|0|0|0|0|0", strMonth.Split("@"c)(0))
        Assert.EndsWith("@PUBLIC", strReported)
        Assert.NotEqual(#1/1/1990#, objINIFile.GetDateTime("N0CALL", "Last usage report", #1/1/1990#))
    End Sub

    ' Starts the web-services stand-in on a free port with its update folder and points the program at it
    Friend Shared Function StartWebServices(strUpdateFolder As String) As Process
        Dim intPort As Integer = FreePort()
        Dim objServer As Process = StartStandIn("WebServices", intPort.ToString & " """ & strUpdateFolder & """", 0, Nothing)
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:" & intPort.ToString & "/", "127.0.0.1")
        For intTry As Integer = 1 To 50
            If objSELSALORInterop.TestInternet("test") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return objServer
    End Function

    ' Posts the body as a browser does, trying again until the form server listens
    Private Shared Sub PostForm(strBody As String)
        For intTry As Integer = 1 To 100
            Try
                Using objClient As New Net.WebClient
                    objClient.Headers(Net.HttpRequestHeader.ContentType) = "multipart/form-data; boundary=b1"
                    objClient.UploadString("http://" & strFormServer & ":" & strFormPort & "/", strBody)
                End Using
                Return
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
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

    <Fact>
    Public Sub TwoReportsWithNoPositionAtOneTimeAreBothKept()
        Dim dttSent As Date = Date.UtcNow
        For Each strSender As String In {"W1AW", "K1ABC"}
            Dim objMessage As New Message With {.MessageDate = dttSent, .Sender = strSender, .Source = strSender, .Subject = "Status", .Body = "Fine"}
            Assert.True(objFormData.ParseFormDataFile(objMessage, "MapFileName=Status" & vbCrLf & "Condition:M:Good,Bad=Good" & vbCrLf))
        Next
        Assert.Equal(2, objFormData.GetFormSet("Status").lstRecords.Count)
    End Sub

    <Fact>
    Public Sub FormLabelEarlyInTheBodyOfATemplateWithDefsStaysInTheMessage()
        File.WriteAllText(strExecutionDirectory & "N0CALL\Templates\Relay.txt", "Def: station=Town hall shelter" & vbCrLf & "Def: contact=Desk officer on duty" & vbCrLf &
            "Subj: Relay from <station>" & vbCrLf & "Msg:" & vbCrLf & "Form: paper copy follows" & vbCrLf)
        Dim objTemplate As New Template(Nothing)
        Using objAnswerer As New ModalAnswerer
            Assert.True(objTemplate.ReadTemplate(New Template.TemplateReadArgs With {.strTemplateFile = "Relay"}), String.Join("; ", objAnswerer.lstShown))
        End Using
        Assert.Equal("Relay from Town hall shelter", objTemplate.strSubject)
        Assert.StartsWith("Form: paper copy follows", objTemplate.strMessage)
    End Sub

End Class

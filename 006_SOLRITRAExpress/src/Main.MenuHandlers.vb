Option Compare Text

Imports System.Text
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.ServiceModel
Imports System.Web
Imports TortatraClient
Imports Newtonsoft.Json
Imports NReco.PdfGenerator
Imports GMap.NET.WindowsForms
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms.ToolTips
Imports GMap.NET.WindowsForms.Markers
Imports TortatraMQTT
Imports System.Security.Permissions

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    ''' <summary>
    ''' Opens the background-tasks viewer as a modal dialog.
    ''' </summary>
    Private Sub mnuViewBackgroundTasks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewBackgroundTasks.Click
        Dim dlgView As New DialogViewBackgroundTasks
        dlgView.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the usage-statistics viewer as a modal dialog.
    ''' </summary>
    Private Sub mnuViewUsageStatistics_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewUsageStatistics.Click
        Dim dlgView As New ViewUsageStats
        dlgView.ShowDialog()

    End Sub

    ''' <summary>
    ''' Opens DialogGenerate309 as a modal dialog.
    ''' </summary>
    Private Sub mnuGenerate309_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGenerate309.Click
        Dim dlgGenerate As New DialogGenerate309
        dlgGenerate.ShowDialog()
    End Sub

    Private Sub mnuSaveMessageAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveMessageAs.Click
        SaveMessageAs()
    End Sub

    Private Sub mnuRightSaveMessageAs_Click(sender As Object, e As EventArgs) Handles mnuRightSaveMessageAs.Click
        SaveMessageAs()
    End Sub

    ''' <summary>
    ''' Only the first selected row is used, and a row with an empty ID does nothing. The text
    ''' written to the file is the decoded message in the same form DisplayFormat(False, False)
    ''' gives for display. Any failure in loading, decoding or writing is reported in a message box
    ''' and nothing else changes.
    ''' </summary>
    Private Sub SaveMessageAs()
        If grdMessageList.SelectedRows.Count > 0 Then
            Dim strMsgId As String = grdMessageList.SelectedRows(0).Cells(intColMessageID).Value
            If Not strMsgId Is Nothing AndAlso strMsgId <> "" Then
                Dim dlgSave As SaveFileDialog = New SaveFileDialog
                dlgSave.DefaultExt = ".txt"
                ' The file name is suggested from the ID, so ID "ABC123" proposes "Message
                ' ABC123.txt".
                dlgSave.FileName = "Message " & strMsgId & ".txt"
                dlgSave.Title = "Save message text"
                Dim result As DialogResult = dlgSave.ShowDialog()
                If result = Windows.Forms.DialogResult.OK Then
                    Try
                        Dim msgTarget As New Message
                        msgTarget.Mime = objExpressDatabase.GetMime(strMsgId)
                        msgTarget.DecodeMime()
                        Dim strBody As String = msgTarget.DisplayFormat(False, False)
                        File.WriteAllText(dlgSave.FileName, strBody)
                        MessageBox.Show("The message has been written to " & dlgSave.FileName)
                    Catch
                        MessageBox.Show("Error saving message: " & Err.Description)
                    End Try
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every selected row of the current folder is exported with one folder type. The type comes
    ''' from strDisplayFolder: the global database is tested first, then personal folders, and
    ''' anything else counts as Fixed.
    ''' </summary>
    Private Sub mnuExportMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExportMessages.Click
        Dim strFolderType As String
        Dim strMessageId As String
        Dim strDate As String
        Dim dttDate As Date

        If grdMessageList.SelectedRows.Count = 0 Then
            MessageBox.Show("You must select the messages to export", "No messages selected", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        strFolderType = "Fixed"

        If objGlobalDatabase.IsGlobalFolder(strDisplayFolder) Then
            strFolderType = "Global"
        ElseIf objExpressDatabase.IsPersonalFolder(strDisplayFolder) Then
            strFolderType = "Personal"
        Else
            ' fixed folder - nothing to do
        End If

        Me.Cursor = Cursors.WaitCursor
        Dim lstSelectedMessages As New List(Of ExportMessage)

        ' Rows lacking an ID or a time cell are skipped. The time text is parsed with
        ' DateTime.MinValue as the fallback, so a bad date still exports, with that minimum date.
        For Each RowView As DataGridViewRow In grdMessageList.SelectedRows
            If Not RowView.Cells(intColMessageID).Value Is Nothing AndAlso Not RowView.Cells(intColTime).Value Is Nothing Then
                strMessageId = RowView.Cells(intColMessageID).Value.ToString
                strDate = RowView.Cells(intColTime).Value.ToString
                Dim objMessage As New ExportMessage
                objMessage.strMessageId = strMessageId
                objMessage.strFolder = strDisplayFolder
                objMessage.strFolderType = strFolderType
                dttDate = objSELSALORInterop.ParseGeneralDate(strDate, System.DateTime.MinValue)
                objMessage.dttDate = dttDate
                lstSelectedMessages.Add(objMessage)
            End If
        Next

        Me.Cursor = Cursors.Default

        Dim objExport As New ExportMessages
        ' The two False arguments mark this as a plain export. The archive path below passes True
        ' and the user's delete-after-archive choice.
        objExport.Export(lstSelectedMessages, False, False)
    End Sub

    Private Sub mnuImportMessages_Click(sender As Object, e As EventArgs) Handles mnuImportMessages.Click
        Dim objImport As New ImportMessages
        objImport.Import()
    End Sub

    ''' <summary>
    ''' Loads the archive options from the current callsign's INI section. Both dates default to 30
    ''' days ago and all the flags to False. The options are written back only when the dialog
    ''' returns OK. Then every message in the local and global registers that passes the filters is
    ''' collected and handed to ExportMessages in archive mode.
    ''' </summary>
    Private Sub mnuArchiveMessages_Click(sender As Object, e As EventArgs) Handles mnuArchiveMessages.Click
        Dim objArchive As New ArchiveControl
        objArchive.dttOldDate = objINIFile.GetDateTime(CallsignAndQualifier, "Archive Old Date", System.DateTime.Now.AddDays(-30))
        objArchive.dttNewDate = objINIFile.GetDateTime(CallsignAndQualifier, "Archive New Date", System.DateTime.Now.AddDays(-30))
        objArchive.blnLimitNew = objINIFile.GetBoolean(CallsignAndQualifier, "Archive Limit New", False)
        objArchive.blnLimitOld = objINIFile.GetBoolean(CallsignAndQualifier, "Archive Limit Old", False)
        objArchive.blnIncludeDeleted = objINIFile.GetBoolean(CallsignAndQualifier, "Archive Include Deleted", False)
        objArchive.blnDeleteAfterArchive = objINIFile.GetBoolean(CallsignAndQualifier, "Archive Delete Messages", False)

        Dim dlgArchive As New DialogArchiveMessages(objArchive)
        If dlgArchive.ShowDialog() = Windows.Forms.DialogResult.OK Then
            objINIFile.WriteDateTime(CallsignAndQualifier, "Archive Old Date", objArchive.dttOldDate)
            objINIFile.WriteBoolean(CallsignAndQualifier, "Archive Limit Old", objArchive.blnLimitOld)
            objINIFile.WriteDateTime(CallsignAndQualifier, "Archive New Date", objArchive.dttNewDate)
            objINIFile.WriteBoolean(CallsignAndQualifier, "Archive Limit New", objArchive.blnLimitNew)
            objINIFile.WriteBoolean(CallsignAndQualifier, "Archive Include Deleted", objArchive.blnIncludeDeleted)
            objINIFile.WriteBoolean(CallsignAndQualifier, "Archive Delete Messages", objArchive.blnDeleteAfterArchive)

            Dim lstMessages As New List(Of ExportMessage)
            Dim dicRegister As Dictionary(Of String, RegisterEntry) = objExpressDatabase.GetDicRegister()
            Dim objEntry As RegisterEntry
            For Each Entry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                objEntry = Entry.Value
                ' Each limit applies only when its flag is set. With blnLimitNew the message time
                ' must be at or after dttNewDate; with blnLimitOld it must be at or before
                ' dttOldDate. For example, with only Limit Old set and dttOldDate of 1 March, a
                ' message from 20 February passes and one from 5 March does not. Messages in
                ' "Deleted Items" pass only when blnIncludeDeleted is set.
                If (Not objArchive.blnLimitNew OrElse Convert.ToDateTime(objEntry.Time) >= objArchive.dttNewDate) And (Not objArchive.blnLimitOld OrElse Convert.ToDateTime(objEntry.Time) <= objArchive.dttOldDate) And (objEntry.Folder <> "Deleted Items" Or objArchive.blnIncludeDeleted) Then
                    Dim objMessage As New ExportMessage
                    objMessage.strMessageId = objEntry.MessageId
                    objMessage.strFolder = objEntry.Folder
                    ' Local register entries are typed Personal or Fixed; Global is kept for the
                    ' second loop.
                    If objExpressDatabase.IsPersonalFolder(objEntry.Folder) Then
                        objMessage.strFolderType = "Personal"
                    Else
                        objMessage.strFolderType = "Fixed"
                    End If
                    lstMessages.Add(objMessage)
                End If
            Next

            dicRegister = objGlobalDatabase.GetDicRegister()
            For Each Entry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                objEntry = Entry.Value
                ' Global register entries get the same date limits, but no Deleted Items test.
                If (Not objArchive.blnLimitNew OrElse Convert.ToDateTime(objEntry.Time) >= objArchive.dttNewDate) And (Not objArchive.blnLimitOld OrElse Convert.ToDateTime(objEntry.Time) <= objArchive.dttOldDate) Then
                    Dim objGlobalMessage As New ExportMessage
                    objGlobalMessage.strMessageId = objEntry.MessageId
                    objGlobalMessage.strFolder = objEntry.Folder
                    objGlobalMessage.strFolderType = "Global"
                    lstMessages.Add(objGlobalMessage)
                End If
            Next

            ' Nothing is exported when no message passes the filters, but the options saved above
            ' stay saved.
            If lstMessages.Count = 0 Then
                MessageBox.Show("No messages were found within the specified dates", "No messages", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim objExport As New ExportMessages
            objExport.Export(lstMessages, True, objArchive.blnDeleteAfterArchive)

        End If

    End Sub

    Private Sub mnuAutoSessionOpen_Click(sender As System.Object, e As System.EventArgs) Handles mnuAutoSessionOpen.Click
        Dim plgAutoOpen As New DialogAutoSessionOpen
        plgAutoOpen.ShowDialog()
    End Sub

    ''' <summary>
    ''' The backup-restore offer is made only when "SOLRITRA Express.ini" is absent from the program
    ''' directory.
    ''' </summary>
    Private Sub CheckNoIniFile()

        If File.Exists(strExecutionDirectory & "SOLRITRA Express.ini") Then Exit Sub

        CheckUseBackupIni()

    End Sub

    ''' <summary>
    ''' Builds the path by plain concatenation, so strExecutionDirectory must end with a path
    ''' separator. The restore dialog appears only when the backup directory exists and holds at
    ''' least one file, and it is given the full list of those file paths.
    ''' </summary>
    Private Sub CheckUseBackupIni()

        ' Check if there is a backup of the INIfile.
        ' If so, ask to restore from it

        Dim strDir As String = strExecutionDirectory & "iniBackup\"
        If Directory.Exists(strDir) Then
            Dim arrINIFiles() As String = Directory.GetFiles(strDir)
            If arrINIFiles.Count = 0 Then
                Exit Sub
            End If
            Dim dlgUse As New UseBackupIniFile(arrINIFiles)
            dlgUse.ShowDialog()
        End If

    End Sub

    ''' <summary>
    ''' The dialog starts from the message box's current font. A non-TrueType choice is rejected and
    ''' the old font stays. The choice is saved to the INI file only after SetFont reports no error
    ''' (an empty string). It is stored as "name|size|style", with the style as its FontStyle
    ''' integer; for example, bold 10-point Consolas is stored as "Consolas|10|1".
    ''' </summary>
    Private Sub mnuFont_Click(sender As System.Object, e As System.EventArgs) Handles mnuFont.Click

        Try
            Using objFontDialog As New FontDialog()
                objFontDialog.FontMustExist = True
                objFontDialog.AllowVectorFonts = True
                objFontDialog.AllowVerticalFonts = False
                objFontDialog.AllowSimulations = False
                objFontDialog.ShowEffects = False
                objFontDialog.ShowColor = False
                objFontDialog.Font = txtMessage.Font
                Dim DLGResults As DialogResult = objFontDialog.ShowDialog()
                If DLGResults = Windows.Forms.DialogResult.Cancel Then Exit Sub
                If IsTrueTypeFont(objFontDialog.Font.Name) Then
                    fntText = objFontDialog.Font
                    Dim strErr As String = SetFont()
                    If strErr <> "" Then
                        MessageBox.Show("Error setting font: " & strErr, "Font error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        objINIFile.WriteString("Properties", "Font text", fntText.Name & "|" & fntText.Size.ToString & "|" & CInt(fntText.Style).ToString)
                    End If
                Else
                    MessageBox.Show("This isn't a TrueType font.  Please select a TrueType font.", "Font error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Using
        Catch
            MessageBox.Show("Error setting font: " & Err.Description, "Font error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as the message-text font, but it starts from the grid's cell font and sets and
    ''' saves fntLists under "Font lists". Exceptions here are also written to the exception log.
    ''' </summary>
    Private Sub mnuFontLists_Click(sender As System.Object, e As System.EventArgs) Handles mnuFontLists.Click
        Try
            Using objFontDialog As New FontDialog()
                objFontDialog.FontMustExist = True
                objFontDialog.AllowVectorFonts = True
                objFontDialog.AllowVerticalFonts = False
                objFontDialog.AllowSimulations = False
                objFontDialog.ShowEffects = False
                objFontDialog.ShowColor = False
                objFontDialog.Font = grdMessageList.DefaultCellStyle.Font
                Dim DLGResults As DialogResult = objFontDialog.ShowDialog()
                If DLGResults = Windows.Forms.DialogResult.Cancel Then Exit Sub
                If IsTrueTypeFont(objFontDialog.Font.Name) Then
                    fntLists = objFontDialog.Font
                    Dim strErr As String = SetFont()
                    If strErr <> "" Then
                        MessageBox.Show("Error setting font: " & strErr, "Font error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        objINIFile.WriteString("Properties", "Font lists", fntLists.Name & "|" & fntLists.Size.ToString & "|" & CInt(fntLists.Style).ToString)
                    End If
                Else
                    MessageBox.Show("This isn't a TrueType font.  Please select a TrueType font.", "Font error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Using

        Catch
            Exceptions("Main.mnuFontLists_Click exception: " & Err.Description, True)
            MessageBox.Show("Exception when loading font list: " & Err.Description, "Font exception", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The menu item and the toolbar button below open the same form-data report dialog.
    ''' </summary>
    Private Sub mnuFormData_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormData.Click
        Dim dlgReport As New DialogFormDataReport
        dlgReport.ShowDialog()
    End Sub

    Private Sub tsbFormMap_Click(sender As System.Object, e As System.EventArgs) Handles tsbFormMap.Click
        Dim dlgReport As New DialogFormDataReport
        dlgReport.ShowDialog()
    End Sub

    ''' <summary>
    ''' Single-key shortcuts. Char.ToUpper makes them case-insensitive: N starts a blank new
    ''' message, S starts a session, R replies, F forwards without the extra option (False), and D
    ''' removes. D goes through mnuRemove.PerformClick, so it follows the same path as the menu,
    ''' including any checks there.
    ''' </summary>
    Private Sub Main_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        Select Case Char.ToUpper(e.KeyChar)
            Case "N"
                Dim dlgMessage As New MessageEditor
                dlgMessage.NewMessage("")
            Case "S"
                StartSession()
            Case "R"
                ReplyToMessage()
            Case "F"
                DoMessageForward(False)
            Case "D"
                mnuRemove.PerformClick()
        End Select
    End Sub

    Private Sub Main_KeyDown(sender As Object, e As KeyEventArgs)
    End Sub

    Private Sub Main_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
    End Sub

    ''' <summary>
    ''' Only an OK from the color dialog applies the changes. Then the message text, the grid
    ''' contents (by redisplaying the folder) and the list colors are reset, and each folder and
    ''' contact list is redrawn.
    ''' </summary>
    Private Sub mnuSetColors_Click(sender As System.Object, e As System.EventArgs) Handles mnuSetColors.Click
        Dim objSetColors As New SetColors
        If objSetColors.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
        SetTextFontAndColors(txtMessage, True)
        DisplayFolder(strDisplayFolder)
        SetListColors()
        lstFixedFolders.Refresh()
        lstPersonalFolders.Refresh()
        lstGlobalFoldersMain.Refresh()
        lstContacts.Refresh()
    End Sub

    ''' <summary>
    ''' Builds a message from a form template file and/or a form data file picked by the user and
    ''' saves it into the Inbox. Missing sender, subject and body are filled with defaults that name
    ''' the files. Each file is added as an attachment under its short name.
    ''' </summary>
    Private Sub mnuImportFormXmlFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuImportFormXmlFile.Click
        Dim dlgGetFile As New GetXmlFileName

        If dlgGetFile.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub

        Dim strTemplateFile As String = dlgGetFile.strXmlFile
        Dim strDataFile As String = dlgGetFile.strFormDataFile
        Dim strFrom As String = dlgGetFile.strFrom
        Dim strSubject As String = dlgGetFile.strSubject
        Dim strBody As String = dlgGetFile.strBody

        Dim strTemplateShort As String = ""
        Dim strDataFileShort As String = ""

        Dim intLastBackslash As Integer
        If strTemplateFile <> "" Then
            ' Forward slashes are first turned into backslashes, so either separator works. For
            ' "C:\forms/ics.xml" the last backslash is at index 8 and the short name is "ics.xml".
            ' A name with no separator gives -1, and Substring(0) keeps the whole string.
            intLastBackslash = strTemplateFile.Replace("/"c, "\"c).LastIndexOf("\"c)
            strTemplateShort = strTemplateFile.Substring(intLastBackslash + 1)
        End If

        If strDataFile <> "" Then
            intLastBackslash = strDataFile.Replace("/"c, "\"c).LastIndexOf("\"c)
            strDataFileShort = strDataFile.Substring(intLastBackslash + 1)
        End If

        If strFrom = "" Then
            strFrom = "(Imported)"
        End If

        ' The template's short name wins over the data file's. When neither file is given, the
        ' message is labelled as manually created.
        If strSubject = "" Then
            If strTemplateFile <> "" Or strDataFile <> "" Then
                If strTemplateFile <> "" Then
                    strSubject = strTemplateShort
                Else
                    strSubject = strDataFileShort
                End If

            Else
                strSubject = "(Manually created message)"
            End If
        End If

        If strBody = "" Then
            If strTemplateFile <> "" Or strDataFile <> "" Then
                strBody = "Imported form files" & vbCrLf
                If strTemplateFile <> "" Then
                    strBody = strBody & "  " & strTemplateShort & vbCrLf
                End If
                If strDataFile <> "" Then
                    strBody = strBody & "  " & strDataFileShort & vbCrLf
                End If
            Else
                strBody = "Manually created message"
            End If
        End If

        Dim objNewMessage As New Message

        With objNewMessage
            ' Dates are in UTC, and the message expires 21 days after creation.
            .MessageDate = System.DateTime.UtcNow
            .ExpirationDate = System.DateTime.UtcNow.AddDays(21)
            .Sender = strFrom
            .ReplyTo = ""
            If strTemplateFile <> "" Or strDataFile <> "" Then
                .Source = "(Imported file)"
            Else
                .Source = "(Manual entry)"
            End If
            .SOLRITRAOriginator = ""
            .SOLRITRADestination = ""
            .RoutingFlag = ""
            .SOLRITRAPath = ""
            .Location = ""
            .Subject = strSubject
            .Body = strBody
            If strTemplateFile <> "" Then
                Dim objTemplateAttachment As New Attachment
                objTemplateAttachment.FileName = strTemplateShort
                ' A file that can't be read is reported and left off the attachments, and the
                ' message is still saved.
                Try
                    objTemplateAttachment.Image = File.ReadAllBytes(strTemplateFile)
                    objTemplateAttachment.FileSize = objTemplateAttachment.Image.Length

                    .Attachments.Add(objTemplateAttachment)
                Catch ex As Exception
                    MessageBox.Show("Could not read " & strTemplateFile & ": " & ex.Message, "File error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

            If strDataFile <> "" Then
                Dim objDataAttachment As New Attachment
                objDataAttachment.FileName = strDataFileShort
                Try
                    objDataAttachment.Image = File.ReadAllBytes(strDataFile)
                    objDataAttachment.FileSize = objDataAttachment.Image.Length

                    .Attachments.Add(objDataAttachment)
                Catch ex As Exception
                    MessageBox.Show("Could not read " & strDataFile & ": " & ex.Message, "File error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

            ' EncodeMime runs after all fields and attachments are set, so the saved MIME includes
            ' them.
            .EncodeMime()
        End With

        ' The message is always stored in the Inbox, whatever folder is shown.
        Call objExpressDatabase.SaveMessage(objNewMessage, "Inbox", True, True, False)

        If strTargetFolder = "Inbox" Then
            DisplayFolder("Inbox")
        Else
            blnNewMessage = True
        End If

    End Sub

    Private Sub tsbShowMessageMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbShowMessageMap.Click
        MapMessageOrigin()
    End Sub

    ''' <summary>
    ''' Only the first selected row is mapped, and only when its decoded message has a Location. The
    ''' GMap dialog is used when a map provider is configured and either the MapCache directory
    ''' exists or an internet test passes. Otherwise the simpler FormDataMap is shown. A null
    ''' FormSet ends the action without any message.
    ''' </summary>
    Private Sub MapMessageOrigin()
        If grdMessageList.SelectedRows.Count > 0 Then

            Dim strMsgId As String = grdMessageList.SelectedRows(0).Cells(intColMessageID).Value
            Dim msgTarget As New Message
            msgTarget.Mime = objExpressDatabase.GetMime(strMsgId)
            msgTarget.DecodeMime()
            If msgTarget.Location Is Nothing OrElse msgTarget.Location = "" Then
                MessageBox.Show("This message does not specify the sender's location.", "No location information", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            Dim objFormSet As FormSet = objFormData.MakeFormSetForMessage(msgTarget)
            If objFormSet Is Nothing Then
                Exit Sub
            End If

            Dim objMapProvider As GMapProvider = GetMapProvider(strMapProvider)

            If Not objMapProvider Is Nothing AndAlso _
               (Directory.Exists(strExecutionDirectory & "MapCache") OrElse objSELSALORInterop.TestInternet("Map cache", False)) Then
                Dim dlg As FormDataGMap = Nothing
                ' An exception from the GMap dialog is logged, not shown. Finally disposes the
                ' dialog whether or not it opened.
                Try
                    dlg = New FormDataGMap(objFormSet, True)
                    dlg.ShowDialog()
                Catch ex As Exception
                    Exceptions("Main.DisplayMessageMap GMap exception: " & ex.ToString(), True)
                Finally
                    If dlg IsNot Nothing Then
                        dlg.Dispose()
                    End If
                    dlg = Nothing
                End Try
            Else
                Dim dlgFormMap As New FormDataMap(objFormSet)
                dlgFormMap.ShowDialog()
                dlgFormMap.Dispose()
            End If
        Else
            MessageBox.Show("No message is selected")
        End If

    End Sub

    ''' <summary>
    ''' Returns True when leaving is allowed: no database is loaded, nothing is unsent, or the user
    ''' confirms with OK. For example, 3 unsent messages produce "There are 3 unsent messages in the
    ''' Outbox." and Cancel returns False.
    ''' </summary>
    Private Function CheckPendingOutbox() As Boolean
        If objExpressDatabase Is Nothing Then Return True

        Dim intUnsent As Integer = objExpressDatabase.CheckPendingOutboundMessages

        If intUnsent = 0 Then Return True

        Dim strResponse As String = "There is 1 unsent message in the Outbox."
        If intUnsent > 1 Then strResponse = "There are " & intUnsent.ToString & " unsent messages in the Outbox."
        If MessageBox.Show(strResponse & vbCr & vbCr & "Are you sure you want to leave this session?", "Messages in Outbox", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then Return True

        Return False
    End Function

    Private Sub mnuMapMessageOrigin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMapMessageOrigin.Click
        MapMessageOrigin()
    End Sub

    Private Sub mnuSetPropParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetPropParameters.Click
        Dim dlgProp As New DialogPropParameters
        dlgProp.ShowDialog()
    End Sub

    ''' <summary>
    ''' OK stores the new search. Cancel clears any search, so cancelling also removes an active
    ''' filter. The folder is redisplayed either way so the grid matches the filter.
    ''' </summary>
    Private Sub tsbFindMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbFindMessages.Click
        Dim dlgFind As New FindMessages

        If dlgFind.ShowDialog() = Windows.Forms.DialogResult.OK Then
            objFindMessage = dlgFind.FindMessageObject
        Else
            objFindMessage = Nothing
        End If

        SetFindMessageIcon()
        DisplayFolder(strDisplayFolder)

    End Sub

    ''' <summary>
    ''' The button image is looked up by resource name, and the old image is kept if the lookup
    ''' returns Nothing. With an active search, the status bar describes it. For example, a sender
    ''' search for "ABC" reads: Showing messages from "ABC". Field values not listed below fall back
    ''' to "matching". With no search, the status text is cleared.
    ''' </summary>
    Public Sub SetFindMessageIcon()
        Dim blnNewActiveState As Boolean = objFindMessage IsNot Nothing

        Dim bmpIconFind As Bitmap = Nothing
        If blnNewActiveState Then
            bmpIconFind = My.Resources.ResourceManager.GetObject("IconFindActive")
        Else
            bmpIconFind = My.Resources.ResourceManager.GetObject("IconFindMessages")
        End If

        If bmpIconFind IsNot Nothing Then
            tsbFindMessages.Image = bmpIconFind
        End If
        blnFindActiveIcon = blnNewActiveState

        If blnNewActiveState Then
            Dim strParam As String = "matching"
            Select Case objFindMessage.enmFindField
                Case FindMessageField.FindFieldBody
                    strParam = "whose body contains"
                Case FindMessageField.FindFieldMessageID
                    strParam = "with message ID"
                Case FindMessageField.FindFieldRecipient
                    strParam = "addressed to"
                Case FindMessageField.FindFieldSender
                    strParam = "from"
                Case FindMessageField.FindFieldSource
                    strParam = "with source"
                Case FindMessageField.FindFieldSubject
                    strParam = "with subject matching"
            End Select
            UpdateMainStatusBar(Nothing, "Showing messages " & strParam & " """ & objFindMessage.strText & """", False)
        Else
            UpdateMainStatusBar(Nothing, "", False)
        End If

    End Sub

    Private Sub StartAutomaticSend()
        ' MaxValue means no retry is pending. When auto-send is enabled and allowed but the
        ' session can't start it, a retry time 30 seconds ahead in UTC is set. AllowAutoSend is
        ' called even when blnAutoSend is False, because VB's And does not short-circuit.
        dttAutoSend = Date.MaxValue
        If blnAutoSend And AllowAutoSend() Then
            If Not objSession Is Nothing Then
                If Not objSession.StartAutoSend() Then
                    dttAutoSend = System.DateTime.UtcNow.AddSeconds(30)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a callsign through SiteProperties in add mode. strLocation records the current step so
    ''' a logged exception names where it happened.
    ''' </summary>
    Private Sub mnuAddCallsign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddCallsign.Click
        ' If an application-ending exception is pending, don't try to make link Global
        If objSELSALORInterop Is Nothing OrElse blnProgramClosing Then Exit Sub

        Dim strLocation As String = "Save callsign info"
        Try
            ' The current identity is saved in locals and the shared fields are cleared, so
            ' SiteProperties opens blank. The strMyOld* shared fields also receive the previous
            ' callsign, and they are not reset on cancel.
            Dim strOldMyCallsign As String = strMyCallsign
            Dim strOldMyCallsignQualifier As String = strMyCallsignQualifier
            Dim strOldShortenedCallsign As String = strMyShortenedCallsign
            Dim strOldGridSquare As String = strMyGridSquare
            Dim strOldWinmor As String = strWinmorRegistration
            strMyOldCallsign = strMyCallsign
            strMyOldCallsignSuffix = strMyCallsignSuffix
            strMyOldCallsignQualifier = strMyCallsignQualifier
            strMyCallsign = ""
            strMyCallsignQualifier = ""
            strMyShortenedCallsign = ""
            strMyGridSquare = ""
            strWinmorRegistration = ""

            strLocation = "Call SiteProperties"
            Dim dlgAddCallsign As New SiteProperties(True)
            Dim dlgResult As DialogResult = dlgAddCallsign.ShowDialog()
            strLocation = "Returned from SiteProperties"
            ' Cancel, or OK with no callsign entered, restores the saved identity (grid square in
            ' upper case) and resets the combo text.
            If dlgResult = Windows.Forms.DialogResult.Cancel Or strMyCallsign = "" Then
                strLocation = "Cancel new callsign add"
                strMyCallsign = strOldMyCallsign
                strMyCallsignQualifier = strOldMyCallsignQualifier
                strMyShortenedCallsign = strOldShortenedCallsign
                strMyGridSquare = strOldGridSquare.ToUpper
                strWinmorRegistration = strOldWinmor

                cmbCallSign.Text = CallsignAndQualifier()
                Exit Sub
            End If

            strLocation = "Add callsign to list"
            ' Registers the new callsign in the INI file before its properties are applied and the
            ' callsign list is rebuilt, then checks the password for it.
            objINIFile.AddCallSign(CallsignAndQualifier)
            SetSiteProperties(strMyCallsign, strMyCallsignQualifier)
            SetCallSign(strMyCallsign, strMyCallsignQualifier)
            strLocation = "call SetupCallSignList"
            SetupCallSignList()
            strLocation = "call VerifyPassword"
            VerifyPassword()

        Catch
            ' During shutdown, or with no interop object, exceptions are dropped without logging.
            If objSELSALORInterop Is Nothing OrElse blnProgramClosing Then Exit Sub
            Exceptions("Main.mnuAddCallsign_Click (" & strLocation & ") exception: " & Err.Description, True)
        End Try

    End Sub

    Private Sub mnuShowLicenseAgreement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowLicenseAgreement.Click
        ' Shows strLicenseAgreementFile for reading only; no acceptance is asked for.
        Dim dlgViewLicense As New LicenseAgreement(strLicenseAgreementFile, LicenseShowType.DisplayOnly)
        dlgViewLicense.ShowDialog()
    End Sub

    Private Sub mnuShowRevisionHistory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowRevisionHistory.Click
        Try
            ' The .txt file opens in whatever program the desktop associates with that type; a
            ' launch failure is logged and shown.
            Call OpenDocument(strExecutionDirectory & "Tortatra_Express_Revision_History.txt")
        Catch
            Exceptions("Main.mnuShowRevisionHistory_Click exception: " & Err.Description, True)
            MessageBox.Show("Windows error trying to launch program to display history .txt file: " & Err.Description, "Windows error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the chosen .log file from the logs directory in its associated program. The inner
    ''' handler shows a launch error to the user; the outer one logs anything else.
    ''' </summary>
    Private Sub mnuLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLogs.Click
        Try
            Dim ofd As New OpenFileDialog
            ofd.Multiselect = True
            ofd.Title = "Select a Log File to View."
            ofd.InitialDirectory = strLogsDirectory
            ofd.Filter = "Log File(.log)|*.log"
            ofd.RestoreDirectory = True
            If ofd.ShowDialog() = DialogResult.OK Then
                Try
                    OpenDocument(ofd.FileName)
                Catch
                    MsgBox(Err.Description, vbInformation)
                End Try
            End If
        Catch
            Exceptions("[Main.Log View Click] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a string from the listed code points, each followed by a space. It encodes the string
    ''' to UTF-8 bytes and decodes it back, then shows the result so the display of round-tripped
    ''' UTF-8 text can be checked by eye.
    ''' </summary>
    Private Sub UTF8test()
        Dim UTF8() As Integer = {&H4F60, &H597D, &H4E16, &H754C}
        Dim objText As New StringBuilder
        For Each intValue As Integer In UTF8
            objText.Append(Char.ConvertFromUtf32(intValue))
            objText.Append(" ")
        Next
        Dim strText As String = objText.ToString

        Dim arrBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(strText)
        MessageBox.Show(System.Text.Encoding.UTF8.GetString(arrBytes), "Test UTF-8", MessageBoxButtons.OK)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class

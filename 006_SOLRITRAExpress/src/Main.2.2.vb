' These are event handlers and helpers on the main form for archiving messages, font and color
' settings, importing form files as Inbox messages, mapping a message's sender location, the
' message search filter, adding a callsign, and opening logs, license and history files. Archiving
' reads its settings from the INI file under the current callsign section, passes them to a dialog
' through one ArchiveControl object, saves them back on OK, then filters both message registers
' into one list for ExportMessages. Several handlers share state such as objINIFile,
' objExpressDatabase, strDisplayFolder, objFindMessage and the callsign strings, which the
' add-callsign handler clears and may restore. Option Compare Text makes = and <> on strings
' case-insensitive here, so folder names such as "Deleted Items" and "Inbox" match in any letter
' case.
Option Compare Text
Imports nsoftware.IPWorks
Imports Microsoft.Win32
Imports System.ServiceModel
Imports System.IO.Compression
Imports GMap.NET.WindowsForms.Markers
Imports System.Net.Security
Imports Tortatra
Imports System.Security.Cryptography
Imports TortatraInterop
Imports GMap.NET.WindowsForms
Imports NetSpell.SpellChecker

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub mnuArchiveMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArchiveMessages.Click
        Dim objArchiveControl As Globals.ArchiveControl

        ' The dialog receives this same instance in its constructor, and the fields read after
        ' ShowDialog returns are taken from this instance.
        objArchiveControl = New Globals.ArchiveControl()

        ' Settings live in the INI section named by callsign and qualifier, so each callsign keeps
        ' its own archive choices. Both dates default to 30 days before now when the key is
        ' absent.
        objArchiveControl.dttOldDate = Globals.objINIFile.GetDateTime(Globals.CallsignAndQualifier(), "Archive Old Date", Date.Now.AddDays(-30))        ' dttOldDate
        objArchiveControl.dttNewDate = Globals.objINIFile.GetDateTime(Globals.CallsignAndQualifier(), "Archive New Date", Date.Now.AddDays(-30))        ' dttNewDate
        objArchiveControl.blnLimitNew = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "Archive Limit New", False)         ' LimitNew
        objArchiveControl.blnLimitOld = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "Archive Limit Old", False)         ' LimitOld
        objArchiveControl.blnIncludeDeleted = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "Archive Include Deleted", False)   ' IncludeDeleted
        objArchiveControl.blnDeleteAfterArchive = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "Archive Delete Messages", False)    ' DeleteAfterArchive
        Dim objArchiveDialog As DialogArchiveMessages = New DialogArchiveMessages(objArchiveControl)  ' Create the dialog

        If objArchiveDialog.ShowDialog() = DialogResult.OK Then   ' Have dialog retrieve the user entered data
            ' Settings are written back only when the dialog returns OK. Any other result leaves
            ' the INI file and the message stores untouched.
            Globals.objINIFile.WriteDateTime(Globals.CallsignAndQualifier(), "Archive Old Date", objArchiveControl.dttOldDate)
            Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "Archive Limit Old", objArchiveControl.blnLimitOld)
            Globals.objINIFile.WriteDateTime(Globals.CallsignAndQualifier(), "Archive New Date", objArchiveControl.dttNewDate)
            Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "Archive Limit New", objArchiveControl.blnLimitNew)
            Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "Archive Include Deleted", objArchiveControl.blnIncludeDeleted)
            Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "Archive Delete Messages", objArchiveControl.blnDeleteAfterArchive)

            ' Messages from the local store and the global store are gathered into this one list
            ' so a single Export call handles them all.
            Dim lstExportMessages As List(Of Globals.ExportMessage) = New List(Of Globals.ExportMessage)
            Dim dicArchiveMessages As Dictionary(Of String, RegisterEntry) = Globals.objExpressDatabase.GetDicRegister    ' Get the register
            For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicArchiveMessages    ' Scan all of the messages   
                Dim objRegEntry As RegisterEntry = objEntry.Value   ' Get the register entry for this message
                ' An entry is kept when three tests pass: the new-date limit is off or its Time is
                ' not earlier than dttNewDate, the old-date limit is off or its Time is not later
                ' than dttOldDate, and it is outside "Deleted Items" unless deleted items are
                ' included. Both bounds are inclusive. With dttNewDate = 1 March, dttOldDate = 31
                ' March and both limits on, a 15 March message is kept and a 1 April message is
                ' skipped.
                If (Not objArchiveControl.blnLimitNew OrElse Not (Convert.ToDateTime(objRegEntry.Time) < objArchiveControl.dttNewDate)) And (Not objArchiveControl.blnLimitOld OrElse Not (Convert.ToDateTime(objRegEntry.Time) > objArchiveControl.dttOldDate)) And ((objRegEntry.Folder <> "Deleted Items") Or objArchiveControl.blnIncludeDeleted) Then
                    Dim objMessage As Globals.ExportMessage = New Globals.ExportMessage()
                    objMessage.strMessageId = objRegEntry.MessageId
                    objMessage.strFolder = objRegEntry.Folder
                    ' The folder type tag records where the message came from: "Personal" for
                    ' folders the database reports as personal, "Fixed" for all others.
                    If Globals.objExpressDatabase.IsPersonalFolder(objRegEntry.Folder) Then objMessage.strFolderType = "Personal" Else objMessage.strFolderType = "Fixed"
                    lstExportMessages.Add(objMessage)
                End If
            Next
            ' The global register uses the same date tests but has no Deleted Items test, and
            ' every entry it keeps is tagged "Global".
            dicArchiveMessages = Globals.objGlobalDatabase.GetDicRegister    ' Get the register
            For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicArchiveMessages    ' Scan all of the messages   
                Dim objRegEntry As RegisterEntry = objEntry.Value   ' Get the register entry for this message
                If (Not objArchiveControl.blnLimitNew OrElse Not (Convert.ToDateTime(objRegEntry.Time) < objArchiveControl.dttNewDate)) And (Not objArchiveControl.blnLimitOld OrElse Not (Convert.ToDateTime(objRegEntry.Time) > objArchiveControl.dttOldDate)) Then
                    Dim objMessage As Globals.ExportMessage = New Globals.ExportMessage()
                    objMessage.strMessageId = objRegEntry.MessageId
                    objMessage.strFolder = objRegEntry.Folder
                    objMessage.strFolderType = "Global"
                    lstExportMessages.Add(objMessage)
                End If
            Next
            ' The dialog settings have already been saved by this point, so an empty result still
            ' keeps the user's choices for next time.
            If lstExportMessages.Count = 0 Then
                MessageBox.Show("No messages were found within the specified dates", "No messages", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim objExport As ExportMessages = New ExportMessages()
            ' The delete flag chosen in the dialog is handed to the exporter unchanged.
            objExport.Export(lstExportMessages, True, objArchiveControl.blnDeleteAfterArchive)
        End If
    End Sub

    Private Sub mnuAutoSessionOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAutoSessionOpen.Click
        Dim objAutoSessionOpen As DialogAutoSessionOpen = New DialogAutoSessionOpen()
        objAutoSessionOpen.ShowDialog()
    End Sub

    ' If the ini file is missing, offers to restore it from a backup
    Private Sub CheckNoIniFile()
        ' The path is built by plain concatenation, so strExecutionDirectory is expected to end
        ' with a backslash.
        If Not IO.File.Exists(Globals.strExecutionDirectory & "SOLRITRA Express.ini") Then
            CheckUseBackupIni()
        End If
    End Sub

    ' If there are any ini file backups in the iniBackup folder, reopen the ini file from the most recent backup
    Private Sub CheckUseBackupIni()
        ' Only two things are checked here: the folder exists and holds at least one file, of any
        ' name. Choosing among the files is left to the UseBackupIniFile dialog, which is given
        ' the full list.
        Dim strDirectory As String = Globals.strExecutionDirectory & "iniBackup\"
        Dim strFiles() As String
        If IO.Directory.Exists(strDirectory) Then
            strFiles = IO.Directory.GetFiles(strDirectory)
            If strFiles.Count() <> 0 Then
                Dim dlgUseBackupIniFile As UseBackupIniFile = New UseBackupIniFile(strFiles)
                dlgUseBackupIniFile.ShowDialog()
            End If
        End If

    End Sub

    Private Sub mnuFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFont.Click
        Dim fdgCustomized As System.Windows.Forms.FontDialog = New System.Windows.Forms.FontDialog()

        fdgCustomized.AllowVectorFonts = False
        fdgCustomized.AllowVerticalFonts = False
        fdgCustomized.AllowSimulations = False
        fdgCustomized.FontMustExist = True
        fdgCustomized.ShowEffects = False
        fdgCustomized.ShowColor = False

        ' The dialog opens on the message text box's current font. Cancel leaves the global font,
        ' the INI file and the display unchanged.
        fdgCustomized.Font = txtMessage.Font
        If fdgCustomized.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            Globals.fntText = fdgCustomized.Font
            ' The font is stored as name, size and numeric FontStyle joined by "|". For example,
            ' 10-point bold Arial is saved as "Arial|10|1", because FontStyle.Bold is 1.
            Globals.objINIFile.WriteString("Properties", "Font text", Globals.fntText.Name & "|" & Globals.fntText.Size.ToString() & "|" & CInt(Globals.fntText.Style).ToString())
            ' SetFont applies the saved global fonts to the controls, so the new choice takes
            ' effect at once.
            SetFont()
        End If

    End Sub

    Private Sub mnuFontLists_Click(sender As Object, e As EventArgs) Handles mnuFontLists.Click
        Dim fdgCustomized As New System.Windows.Forms.FontDialog

        fdgCustomized.AllowVectorFonts = False
        fdgCustomized.AllowVerticalFonts = False
        fdgCustomized.AllowSimulations = False
        fdgCustomized.FontMustExist = True
        fdgCustomized.ShowEffects = False
        fdgCustomized.ShowColor = False

        ' This works like the text font handler, but it starts from the message grid's default
        ' cell font and saves under the "Font lists" key.
        fdgCustomized.Font = grdMessageList.DefaultCellStyle.Font
        If fdgCustomized.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            Globals.fntLists = fdgCustomized.Font
            Globals.objINIFile.WriteString("Properties", "Font lists", Globals.fntLists.Name & "|" & Globals.fntLists.Size.ToString() & "|" & CInt(Globals.fntLists.Style).ToString())
            SetFont()
        End If
    End Sub

    Private Sub mnuFormData_Click(sender As Object, e As EventArgs) Handles mnuFormData.Click
        Dim frmFormData As New DialogFormDataReport()
        frmFormData.ShowDialog()
    End Sub

    Private Sub tsbFormMap_Click(sender As Object, e As EventArgs) Handles tsbFormMap.Click
        ' The toolbar button opens the same form data report dialog as the menu item.
        Dim frmFormData As New DialogFormDataReport()
        frmFormData.ShowDialog()
    End Sub
    Private Sub Main_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' The key is upper-cased so that, for example, "r" and "R" both trigger Reply. Any key not
        ' listed does nothing.
        Select Case Char.ToUpper(e.KeyChar)
            Case "N"c
                Dim objMessageEditor As New MessageEditor()
                objMessageEditor.NewMessage("")
            Case "S"c
                StartSession()
            Case "R"c
                ReplyToMessage()
            Case "F"c
                DoMessageForward(False)
            Case "D"c
                ' Delete goes through the menu item's click so it follows the same path as
                ' choosing Remove from the menu.
                mnuRemove.PerformClick()
        End Select
    End Sub

    Private Sub Main_KeyDown(sender As Object, e As KeyEventArgs)
    End Sub

    Private Sub Main_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
    End Sub

    Private Sub mnuSetColors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetColors.Click
        Dim objSetColors As SetColors = New SetColors()
        ' Colors are reapplied only on OK. Redisplaying the current folder repaints the message
        ' grid, and each list is refreshed so it repaints with the new colors.
        If objSetColors.ShowDialog() = Windows.Forms.DialogResult.OK Then
            SetTextFontAndColors(txtMessage, True)
            DisplayFolder(strDisplayFolder)
            SetListColors()
            lstFixedFolders.Refresh()
            lstPersonalFolders.Refresh()
            lstGlobalFoldersMain.Refresh()
            lstContacts.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' A message is built from an optional form XML file and an optional form data file, with
    ''' user-supplied or default sender, subject and body, and saved to the Inbox.
    ''' </summary>
    Private Sub mnuImportFormXmlFile_Click(sender As Object, e As EventArgs) Handles mnuImportFormXmlFile.Click
        Dim xmlDialog As New GetXmlFileName
        If xmlDialog.ShowDialog <> DialogResult.Cancel Then
            Dim strXmlPath As String = xmlDialog.strXmlFile
            Dim strDataPath As String = xmlDialog.strFormDataFile
            Dim strFrom As String = xmlDialog.strFrom
            Dim strSubject As String = xmlDialog.strSubject
            Dim strBody As String = xmlDialog.strBody
            Dim strXml As String = ""
            Dim strData As String = ""
            Dim intPos As Integer
            If strXmlPath <> "" Then
                ' Only the file name is kept. For "C:\Forms\Report.xml" the last backslash is at
                ' index 8, giving "Report.xml". With no backslash LastIndexOf returns -1, so
                ' Substring(0) keeps the whole string.
                intPos = strXmlPath.LastIndexOf("\"c)
                strXml = strXmlPath.Substring(intPos + 1)
            End If
            If strDataPath <> "" Then
                intPos = strDataPath.LastIndexOf("\"c)
                strData = strDataPath.Substring(intPos + 1)
            End If
            If strFrom = "" Then
                strFrom = "(Imported)"
            End If
            ' When no subject is entered, the XML file name is used first, then the data file
            ' name, then a fixed text when neither file was chosen.
            If strSubject = "" Then
                If strXmlPath <> "" Or strDataPath <> "" Then
                    If strXmlPath <> "" Then
                        strSubject = strXml
                    Else
                        strSubject = strData
                    End If
                Else
                    strSubject = "(Manually created message)"
                End If
            End If
            ' A default body lists each imported file name on its own indented line, ending with
            ' CR LF.
            If strBody = "" Then
                If strXmlPath <> "" Or strDataPath <> "" Then
                    strBody = "Imported form files" & vbCrLf
                    If strXmlPath <> "" Then strBody = strBody & "  " & strXml & vbCrLf
                    If strDataPath <> "" Then strBody = strBody & "  " & strData & vbCrLf
                Else
                    strBody = "Manually created message"
                End If
            End If
            Dim objMessage As New Message
            With objMessage
                ' Both dates are in UTC, and the message expires 21 days after import.
                .MessageDate = Date.UtcNow
                .ExpirationDate = Date.UtcNow.AddDays(21)
                .Sender = strFrom
                .ReplyTo = ""
                ' Source records whether any file was chosen, which separates imported messages
                ' from manually created ones.
                If strXmlPath <> "" Or strDataPath <> "" Then .Source = "(Imported file)" Else .Source = "(Manual entry)"
                .SOLRITRAOriginator = ""
                .SOLRITRADestination = ""
                .RoutingFlag = ""
                .SOLRITRAPath = ""
                .Location = ""
                .Subject = strSubject
                .Body = strBody
                If strXmlPath <> "" Then
                    Dim attXml As New Attachment
                    With attXml
                        .FileName = strXml
                        ' An unreadable file is reported and skipped. The message is still
                        ' saved, just without that attachment.
                        Try
                            ' FileSize is set only after ReadAllBytes succeeds, and the attachment
                            ' is added only then, so a failed read adds nothing.
                            .Image = IO.File.ReadAllBytes(strXmlPath)
                            .FileSize = CInt(.Image.Length)
                            objMessage.Attachments.Add(attXml)
                        Catch ex As Exception
                            MessageBox.Show("Could not read " & strXmlPath & ": " & ex.Message, "File error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End With
                End If
                If strDataPath <> "" Then
                    Dim attData As New Attachment
                    With attData
                        .FileName = strData
                        Try
                            .Image = IO.File.ReadAllBytes(strDataPath)
                            .FileSize = CInt(.Image.Length)
                            objMessage.Attachments.Add(attData)
                        Catch ex As Exception
                            MessageBox.Show("Could not read " & strDataPath & ": " & ex.Message, "File error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End With
                End If
                ' EncodeMime runs after every header, the body and all attachments are set, so the
                ' encoded MIME includes them.
                .EncodeMime()
            End With
            objExpressDatabase.SaveMessage(objMessage, "Inbox", True, True)
            ' An open Inbox is refreshed right away so the new message appears. Otherwise
            ' blnNewMessage is set and no redisplay happens here.
            If strDisplayFolder = "Inbox" Then
                DisplayFolder("Inbox")
            Else
                blnNewMessage = True
            End If
        End If
    End Sub

    Private Sub tsbShowMessageMap_Click(sender As Object, e As EventArgs) Handles tsbShowMessageMap.Click
        MapMessageOrigin()
    End Sub

    Private Sub mnuMapMessageOrigin_Click(sender As Object, e As EventArgs) Handles mnuMapMessageOrigin.Click
        MapMessageOrigin()
    End Sub

    ''' <summary>
    ''' Only the first selected row is used. Its message ID selects the stored MIME, which is
    ''' decoded to read the Location header.
    ''' </summary>
    Private Sub MapMessageOrigin()
        If grdMessageList.SelectedRows.Count > 0 Then
            Dim strMessageId As String = grdMessageList.SelectedRows(0).Cells(intColMessageID).Value

            Dim objMessage As New Message
            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
            objMessage.DecodeMime()
            ' A missing Location and an empty one are both treated as no location.
            If objMessage.Location Is Nothing OrElse objMessage.Location = "" Then
                MessageBox.Show("This message does not specify the sender's location.", "No location information", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            Else
                ' If no form set can be built for the message, the method ends without showing any
                ' map or message.
                Dim objFormSet As FormSet = objFormData.MakeFormSetForMessage(objMessage)
                If (objFormSet IsNot Nothing) Then
                    ' The GMap view is used only when a provider is found for strMapProvider and
                    ' either a MapCache folder exists or the internet test passes. In every other
                    ' case the code falls through to the simpler FormDataMap.
                    Dim provider = GetMapProvider(strMapProvider)
                    If provider IsNot Nothing Then
                        ' If there is a Map Cache folder or we have internet
                        If IO.Directory.Exists(strExecutionDirectory & "MapCache") OrElse objSELSALORInterop.TestInternet("Map cache", False) Then
                            Dim formGMap As New FormDataGMap(objFormSet, True)
                            formGMap.ShowDialog()
                            ' A form shown with ShowDialog is not disposed when it closes, so it
                            ' is disposed explicitly. The Return stops the fallback map from also
                            ' opening.
                            formGMap.Dispose()
                            Return
                        End If
                    End If
                    Dim frmFormData As New FormDataMap(objFormSet)
                    frmFormData.ShowDialog()
                    frmFormData.Dispose()
                End If
            End If
        Else
            MessageBox.Show("No message is selected")
        End If
    End Sub

    ''' <summary>
    ''' Returns True when leaving the session may go ahead: the database is not yet set up, the
    ''' Outbox has no pending messages, or the user confirms with OK. Cancel returns False.
    ''' </summary>
    Private Function CheckPendingOutbox() As Boolean

        Dim intCount As Integer
        Dim strSessionEndMessage As String
        Dim objResult As DialogResult

        If objExpressDatabase Is Nothing Then Return True    ' No code indicates we were called before database initialized
        intCount = objExpressDatabase.CheckPendingOutboundMessages
        If intCount = 0 Then Return True
        strSessionEndMessage = "There is 1 unsent message in the Outbox."    ' Assume there is only 1 message
        ' The wording follows the count. For example, 3 produces "There are 3 unsent messages in
        ' the Outbox."
        If intCount > 1 Then strSessionEndMessage = "There are " & intCount.ToString & " unsent messages in the Outbox."    ' More than 1 message
        objResult = MessageBox.Show(strSessionEndMessage & vbCr & vbCr _
                        & "Are you sure you want to leave this session?", "Messages in Outbox", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If objResult = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub mnuSetPropParameters_Click(sender As Object, e As EventArgs) Handles mnuSetPropParameters.Click
        Dim dlgProp As New DialogPropParameters

        dlgProp.ShowDialog()
    End Sub

    Private Sub tsbFindMessages_Click(sender As Object, e As EventArgs) Handles tsbFindMessages.Click
        Dim frmFindMessage As New FindMessages

        ' OK sets the active search from the dialog. Any other result clears it. The icon and
        ' folder list are then refreshed so the grid and advice label reflect the filter.
        If frmFindMessage.ShowDialog = DialogResult.OK Then
            objFindMessage = frmFindMessage.FindMessageObject
        Else
            objFindMessage = Nothing
        End If
        SetFindMessageIcon()
        DisplayFolder(strDisplayFolder)
    End Sub
    ''' <summary>
    ''' The toolbar icon and the advice label follow whether objFindMessage is set. If a resource is
    ''' missing, the current image is kept. blnFindActiveIcon records which state was applied.
    ''' </summary>
    Public Sub SetFindMessageIcon()
        Dim blnActive As Boolean = objFindMessage IsNot Nothing
        Dim objImage As Bitmap = Nothing
        Dim strStateActive As String

        If blnActive Then
            objImage = CType(My.Resources.ResourceManager.GetObject("IconFindActive"), Bitmap)
        Else
            objImage = CType(My.Resources.ResourceManager.GetObject("IconFindMessages"), Bitmap)
        End If
        If objImage IsNot Nothing Then
            tsbFindMessages.Image = objImage
        End If
        blnFindActiveIcon = blnActive

        If blnActive Then
            ' "matching" is the wording for any find field not listed below.
            strStateActive = "matching"
            Select Case objFindMessage.enmFindField
                Case FindMessageField.FindFieldBody
                    strStateActive = "whose body contains"
                Case FindMessageField.FindFieldMessageID
                    strStateActive = "with message ID"
                Case FindMessageField.FindFieldRecipient
                    strStateActive = "addressed to"
                Case FindMessageField.FindFieldSender
                    strStateActive = "from"
                Case FindMessageField.FindFieldSource
                    strStateActive = "with source"
                Case FindMessageField.FindFieldSubject
                    strStateActive = "with subject matching"
            End Select
            ' For example, a subject search for weather shows: Showing messages with subject
            ' matching "weather".
            lblAdvice.Text = "Showing messages " & strStateActive & " """ & objFindMessage.strText & """"
        Else
            lblAdvice.Text = ""
        End If
    End Sub

    Private Sub StartAutomaticSend()

        ' Date.MaxValue means no automatic send is scheduled.
        dttAutoSend = Date.MaxValue                  ' Initialize for no automatic send
        ' Plain And means AllowAutoSend() is called even when blnAutoSend is False. AndAlso calls
        ' StartAutoSend only when everything before it is true, including objSession not being
        ' Nothing. A retry is scheduled 30 seconds ahead only when StartAutoSend returns False.
        If blnAutoSend And AllowAutoSend() And objSession IsNot Nothing AndAlso Not objSession.StartAutoSend Then
            dttAutoSend = Date.UtcNow.AddSeconds(30)   ' Retry if error such as SELSALOR not added to allow auto send
        End If
    End Sub

    Private Sub mnuAddCallsign_Click(sender As Object, e As EventArgs) Handles mnuAddCallsign.Click
        Dim strSavedCallsign As String
        Dim strMyOldQualifier As String
        Dim strMyOldShortenedCallsign As String
        Dim strCurrentGridSquare As String
        Dim strOldWinmorRegistration As String

        ' strStep names the stage reached, so the exception report shows where the failure
        ' happened.
        Dim strStep As String = "Save callsign info"

        ' The work runs only while the interop object exists and the program is not closing.
        If Not Me Is Nothing AndAlso Not objSELSALORInterop Is Nothing AndAlso Not blnProgramClosing Then

            Try

                ' These locals keep the current identity so it can be restored if the add is
                ' cancelled.
                strSavedCallsign = strMyCallsign
                strMyOldQualifier = strMyCallsignQualifier
                strMyOldShortenedCallsign = strMyShortenedCallsign
                strCurrentGridSquare = strMyGridSquare
                strOldWinmorRegistration = strWinmorRegistration

                ' The strMyOld* fields keep the previous callsign and are not reset on either path
                ' below.
                strMyOldCallsign = strMyCallsign
                strMyOldCallsignSuffix = strMyCallsignSuffix
                strMyOldCallsignQualifier = strMyCallsignQualifier

                ' The identity fields are cleared before the dialog opens. An empty strMyCallsign
                ' afterwards therefore means no new callsign was entered.
                strMyCallsign = ""
                strMyCallsignQualifier = ""
                strMyShortenedCallsign = ""
                strMyGridSquare = ""
                strWinmorRegistration = ""

                strStep = "Call SiteProperties"
                Dim objSiteProp As New SiteProperties(True)
                Dim objDialogResult As DialogResult = objSiteProp.ShowDialog

                strStep = "Returned from SiteProperties"

                ' Cancel or a blank callsign restores all five saved values, with the grid square
                ' upper-cased. The combo box is reset to show the restored callsign.
                If objDialogResult = Windows.Forms.DialogResult.Cancel Or strMyCallsign = "" Then
                    strStep = "Cancel new callsign add"
                    strMyCallsign = strSavedCallsign
                    strMyCallsignQualifier = strMyOldQualifier
                    strMyShortenedCallsign = strMyOldShortenedCallsign
                    strMyGridSquare = strCurrentGridSquare.ToUpper
                    strWinmorRegistration = strOldWinmorRegistration

                    cmbCallSign.Text = CallsignAndQualifier()
                Else
                    strStep = "Add callsign to list"
                    ' The new callsign is added to the INI list first. Site properties and the
                    ' active callsign are then applied before the list is rebuilt and the password
                    ' checked.
                    objINIFile.AddCallSign(CallsignAndQualifier())
                    SetSiteProperties(strMyCallsign, strMyCallsignQualifier)
                    SetCallSign(strMyCallsign, strMyCallsignQualifier)
                    strStep = "call SetupCallSignList"

                    SetupCallSignList()

                    strStep = "call VerifyPassword"

                    VerifyPassword()
                End If
            Catch
                ' Exceptions raised while the program is closing, or after the interop object is
                ' gone, are dropped without a report.
                If Me Is Nothing OrElse objSELSALORInterop Is Nothing OrElse blnProgramClosing Then Return

                Exceptions("Main.mnuAddCallsign_Click (" & strStep & ") exception: " & Err.Description, True)

            End Try

        End If
        Return

    End Sub

    Private Sub mnuLogs_Click_1(sender As Object, e As EventArgs) Handles mnuLogs.Click
        Dim vOpenDialog As OpenFileDialog


        'THIS WILL DECLARE A NEW INSTANCE OF OpenFileDialog
        'AND DISPLAY THE "OPEN" DIALOG BOX

        Try

            ' The dialog opens in the logs folder and lists only .log files. RestoreDirectory puts
            ' the process working directory back after it closes.
            vOpenDialog = New OpenFileDialog
            vOpenDialog.Multiselect = True
            vOpenDialog.Title = "Select a Log File to View."
            vOpenDialog.InitialDirectory = Globals.strLogsDirectory
            vOpenDialog.Filter = "Log File(.log)|*.log"
            vOpenDialog.RestoreDirectory = True

            If vOpenDialog.ShowDialog = DialogResult.OK Then
                Try

                    ' The selected file opens with whatever program the shell associates with
                    ' .log. A launch failure is shown to the user, while any other error is
                    ' reported through Exceptions.
                    System.Diagnostics.Process.Start(vOpenDialog.FileName)
                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try

            End If

        Catch
            Exceptions("[Main.Log View Click] " & Err.Description, True)
        End Try

    End Sub

    Private Sub mnuShowLicenseAgreement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowLicenseAgreement.Click
        ' The license is shown in display-only mode.
        Dim objLicenseDialog As LicenseAgreement = New LicenseAgreement(strLicenseAgreementFile, LicenseShowType.DisplayOnly)
        objLicenseDialog.ShowDialog()

        Return
    End Sub

    Private Sub mnuShowRevisionHistory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowRevisionHistory.Click
        Dim strHistoryFile As String = strExecutionDirectory & "Tortatra_Express_Revision_History.txt"

        Try
            ' The history text file opens with the program the shell associates with .txt. A
            ' failure is both logged through Exceptions and shown to the user.
            Process.Start(strHistoryFile)
        Catch
            Exceptions("Main.mnuShowRevisionHistory_Click exception: " & Err.Description, True)
            MessageBox.Show("Windows error trying to launch program to display history .txt file: " & Err.Description, "Windows error", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base Dispose runs even if disposing the designer components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class

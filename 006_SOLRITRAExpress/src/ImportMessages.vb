Option Compare Text
Imports XMLlib

Public Class ImportMessages
    Private strExportProgramVersion As String
    Private strExportDateTime As String
    Private strExportCallsign As String
    ''' <summary>
    ''' Totals for one Import run, shown in the final summary; each message entry adds to exactly
    ''' one of them.
    ''' </summary>
    Private intNumImported As Integer = 0
    Private intNumDuplicates As Integer = 0
    Private intNumInvalid As Integer = 0
    ''' <summary>
    ''' Distinct "foldertype:folder" strings, such as "Personal:Net Reports", for folders that
    ''' received at least one message; used afterwards to refresh those folders and build the
    ''' summary text.
    ''' </summary>
    Private lstFolders As New List(Of String)

    ''' <summary>
    ''' Steps run in a fixed order: read the file, parse it, read the export parameters, import each
    ''' entry, call WriteRegistry on both databases, refresh the touched folders, then report. Any
    ''' failure shows a message box and ends the import, and the wait cursor is reset before each
    ''' box.
    ''' </summary>
    Public Sub Import()
        Dim objDialog As DialogImportMessagesFileName = New DialogImportMessagesFileName
        Dim strFileName As String

        If objDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        strFileName = objDialog.strFileName
        objMain.Cursor = Cursors.WaitCursor
        Dim strXML As String
        Try
            strXML = System.IO.File.ReadAllText(strFileName)
        Catch exErr As Exception
            objMain.Cursor = Cursors.Default
            MessageBox.Show("Exception reading xml file: " & exErr.Message, "Error reading file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Dim objXmlParser As New XMLclass
        Dim objXML As XMLelement
        Try
            ' A Nothing result means the parser found no root element.
            objXML = objXmlParser.Parse(strXML, False)
            If objXML Is Nothing Then
                objMain.Cursor = Cursors.Default
                MessageBox.Show("Unable to find head of xml file", "Bad xml file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            Dim strError As String = ParseExportParameters(objXML)
            If strError <> "" Then
                objMain.Cursor = Cursors.Default
                MessageBox.Show(strError, "Bad xml file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        Catch
            objMain.Cursor = Cursors.Default
            Exceptions("ImportMessages.Import exception parsing parameters: " & Err.Description, True)
            MessageBox.Show("Error importing parameters: " & Err.Description, "Error importing", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Try
            ' message_list is looked up under the root element the parser returned.
            Dim objXmlMsgList As XMLelement = objXML.Find("message_list")
            If objXmlMsgList Is Nothing Then
                objMain.Cursor = Cursors.Default
                MessageBox.Show("Unable to find message_list section of xml file", "Bad xml file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim strError As String
            ' A bad entry is counted and logged as invalid without stopping the loop; only an
            ' exception that reaches the handler below ends the remaining entries.
            For Each objXmlMsg As XMLelement In objXmlMsgList.Elements("")
                strError = ImportMessage(objXmlMsg)
                ' An empty result covers both a successful import and a skipped duplicate;
                ' ImportMessage counts those itself.
                If strError <> "" Then
                    intNumInvalid += 1
                    Exceptions("[ImportMessages.Import] Invalid archived message was skipped: " & strError, False)
                End If
                ' DoEvents lets the window repaint while a long archive is processed.
                System.Windows.Forms.Application.DoEvents()
            Next
        Catch
            objMain.Cursor = Cursors.Default
            Exceptions("ImportMessages.Import exception parsing message entries: " & Err.Description, True)
            MessageBox.Show("Error parsing message entries: " & Err.Description, "Error parsing messages", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' WriteRegistry is called once on each database, after the whole loop rather than per
        ' message.
        objGlobalDatabase.WriteRegistry("Import")
        objExpressDatabase.WriteRegistry("Import")

        Dim strFolders As String = ""
        Try
            For Each strFolder In lstFolders
                ' Splits the string recorded by ImportMessage. "Personal:Net Reports" refreshes
                ' Net Reports with type Personal and adds "(Personal) Net Reports" to the summary,
                ' while "Fixed:Inbox" adds only "Inbox"; entries are joined with commas.
                Dim strParts() As String = strFolder.Split(New Char() {":"c}, 2)
                objMain.UpdateFolder(strParts(0), strParts(1))
                If strFolders <> "" Then strFolders &= ","
                If strParts(0) <> "Fixed" Then
                    strFolders &= "(" & strParts(0) & ") "
                End If
                strFolders &= strParts(1)
            Next
        Catch
            objMain.Cursor = Cursors.Default
            Exceptions("ImportMessages.Import exception updating folders: " & Err.Description, True)
            MessageBox.Show("Error updating folders: " & Err.Description, "Error updating folders", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        objMain.Cursor = Cursors.Default
        Dim datExport As Date = ParseNetworkDate(strExportDateTime, #1/1/1990#, "")
        Dim strExportDate As String
        strExportDate = Globals.FormatDate(datExport)
        MessageBox.Show("Completed message import." & vbCrLf _
                & "Messages were exported by " & strExportCallsign & " on " & strExportDate & " (utc)" & vbCrLf _
                & "Messages were imported into " & strFolders & vbCrLf _
                & "Number of messages imported = " & intNumImported.ToString & vbCrLf _
                & "Number of duplicates already in database = " & intNumDuplicates.ToString & vbCrLf _
                & "Number of invalid messages skipped = " & intNumInvalid.ToString,
            "Import finished", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Returns an empty string when the entry was imported or was a duplicate, otherwise a reason
    ''' that the caller counts as invalid. The ID and duplicate checks run before the mime block is
    ''' decoded, so known messages are skipped without decoding.
    ''' </summary>
    Private Function ImportMessage(ByVal objXmlMsg As XMLelement) As String
        Dim strMessageID As String = objXmlMsg.ValueOf("id", "")
        If strMessageID = "" Then
            Return "Missing Message ID entry"
        End If
        If Not IsValidMessageId(strMessageID) Then
            Return "Invalid Message ID entry: " & strMessageID
        End If

        ' Missing values default to the fixed Inbox.
        Dim strFolderType As String = objXmlMsg.ValueOf("foldertype", "Fixed")
        Dim strFolder As String = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("folder", "Inbox"))

        ' An ID already registered in either database counts as a duplicate, not as an error.
        If objExpressDatabase.MessageInRegister(strMessageID) OrElse objGlobalDatabase.MessageInRegister(strMessageID) Then
            intNumDuplicates += 1
            Return ""
        End If

        Try
            ' Exceptions from here on, including Convert failures, are caught, logged and returned
            ' as the error text.
            Dim objMessage As Message = New Message(strMessageID)
            objMessage.MIME = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("mime", ""))
            If objMessage.MIME Is Nothing OrElse objMessage.MIME = "" Then
                Return "Missing mime block for message " & strMessageID
            End If

            objMessage.DownloadServer = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("downloadserver", ""))
            objMessage.MessageServer = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("messageserver", ""))
            ' Convert.ToBoolean accepts only True or False in any letter case, and Convert.ToInt32
            ' below needs an integer string; any other value throws and makes the entry invalid.
            objMessage.PeerToPeer = Convert.ToBoolean(objXmlMsg.ValueOf("peertopeer", "False"))
            objMessage.SOLRITRADestination = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("rmsdestination", ""))
            objMessage.SOLRITRAOriginator = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("rmsoriginator", ""))
            objMessage.SOLRITRAPath = RemoveControl(System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("rmspath", "")))
            objMessage.Location = RemoveControl(System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("location", "")))
            objMessage.RoutingFlag = objXmlMsg.ValueOf("routingflag", "")
            objMessage.Unread = Convert.ToBoolean(objXmlMsg.ValueOf("unread", "False"))
            objMessage.Forwarded = objXmlMsg.ValueOf("forwarded", "")
            objMessage.Replied = objXmlMsg.ValueOf("replied", "")
            objMessage.Acknowledged = objXmlMsg.ValueOf("acknowledged", "")
            objMessage.AttachmentsOpened = objXmlMsg.ValueOf("attachmentsopened", "")
            objMessage.Flags = Convert.ToInt32(objXmlMsg.ValueOf("flags", "0"))
            ' After decoding, the MIME Message-ID must be valid and must equal the archive ID
            ' ignoring case, so an entry whose id and mime disagree is rejected.
            If Not objMessage.DecodeMime() Then
                Exceptions("[ImportMessages.ImportMessage] MIME decoding failed. Message was not imported: " & strMessageID, True)
                Return "Unable to decode MIME for message " & strMessageID
            End If
            If Not Globals.IsValidMessageId(objMessage.MessageId) Then
                Return "Invalid MIME Message-ID for imported message " & strMessageID
            End If
            If Not String.Equals(objMessage.MessageId, strMessageID, StringComparison.OrdinalIgnoreCase) Then
                Return "The MIME Message-ID does not match the archive Message ID " & strMessageID
            End If

            ' Repeats the duplicate check with the decoded ID, which may differ from the archive
            ' ID in letter case.
            If objExpressDatabase.MessageInRegister(objMessage.MessageId) OrElse objGlobalDatabase.MessageInRegister(objMessage.MessageId) Then
                intNumDuplicates += 1
                Return ""
            End If

            strFolderType = objXmlMsg.ValueOf("foldertype", "Fixed")
            strFolder = System.Web.HttpUtility.HtmlDecode(objXmlMsg.ValueOf("folder", "Inbox"))
            ' Option Compare Text makes these comparisons case-insensitive, so "global" also
            ' selects the global database. Global and Personal folders are created before saving;
            ' any other type, including the default Fixed, is saved into the express database
            ' without creating a folder.
            If strFolderType = "Global" Then
                objGlobalDatabase.MakeGlobalFolder(strFolder)
                objGlobalDatabase.SaveMessage(objMessage, strFolder, False)
            ElseIf strFolderType = "Personal" Then
                objExpressDatabase.MakePersonalFolder(strFolder)
                objExpressDatabase.SaveMessage(objMessage, strFolder, False, False, True)
            Else
                Dim blnUnread As Boolean = False
                ' The fourth SaveMessage argument is True only for Inbox and Read Items, matched
                ' case-insensitively, and False for every other fixed folder.
                If strFolder = "Inbox" Or strFolder = "Read Items" Then blnUnread = True
                objExpressDatabase.SaveMessage(objMessage, strFolder, False, blnUnread, True)
            End If

            ' Recorded only after a successful save, so duplicates and failed entries never add a
            ' folder to the refresh list or the summary.
            Dim strEntry As String = strFolderType & ":" & strFolder
            If Not lstFolders.Contains(strEntry) Then lstFolders.Add(strEntry)

            intNumImported += 1
        Catch
            Exceptions("ImportMessage exception: " & Err.Description, True)
            Return Err.Description
        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Returns error text only when export_parameters is missing; absent values become empty
    ''' strings, which show as blanks in the summary.
    ''' </summary>
    Private Function ParseExportParameters(ByVal objExport As XMLelement) As String
        Dim objExportParameters As XMLelement = objExport.Find("export_parameters")
        If objExportParameters Is Nothing Then
            Return "Unable to find export_parameters section of xml file"
        End If

        strExportProgramVersion = objExportParameters.ValueOf("tortatra_express_version", "")
        strExportDateTime = objExportParameters.ValueOf("export_datetime_utc", "")
        strExportCallsign = objExportParameters.ValueOf("callsign", "")

        Return ""
    End Function
End Class

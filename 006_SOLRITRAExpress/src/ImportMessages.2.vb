' Imports messages from an XML export file, chosen through a dialog, into the express and global
' databases. Import reads and parses the file, lets ParseExportParameters store the export header
' in fields, then passes each child of message_list to ImportMessage. ImportMessage skips
' duplicates, saves new messages and records each folder it touched. After all messages are saved,
' Import writes both registries, refreshes each recorded folder on the main form and shows a
' summary built from the counters and header fields. Option Compare Text makes the folder name and
' type comparisons below case-insensitive.
Option Compare Text
Public Class ImportMessages

    ''' <summary>
    ''' These fields are filled by ParseExportParameters before any message is read; the date and
    ''' callsign appear in the final summary.
    ''' </summary>
    Dim strExportProgramVersion As String
    Dim strExportDateTime As String
    Dim strExportCallsign As String
    ''' <summary>
    ''' The counters and folder list are only initialised with the instance and are not reset in
    ''' Import, so repeated Import calls on one instance add to them.
    ''' </summary>
    Dim intNumImported As Integer = 0
    Dim intNumDuplicates As Integer = 0
    ''' <summary>
    ''' Entries have the form "Type:Folder", for example "Personal:Drafts". There is one entry per
    ''' distinct pair, and Import later uses them to refresh the main display.
    ''' </summary>
    Dim lstFolders As New List(Of String)

    Public Sub Import()
        ' imports an xml file of exported messages
        Dim dlgGetFile As New DialogImportMessagesFileName
        Dim strReadFile As String

        ' Nothing happens unless the dialog returns OK. From here on, every exit path sets the
        ' cursor back to Default before it reports or returns.
        If dlgGetFile.ShowDialog() = DialogResult.OK Then
            Dim strFileName As String = dlgGetFile.strFileName
            Globals.objMain.Cursor = Cursors.WaitCursor


            Try
                ' The whole file is read into one string before parsing; a read failure ends the
                ' import before any state changes.
                strReadFile = System.IO.File.ReadAllText(strFileName)
            Catch ex As Exception
                Globals.objMain.Cursor = Cursors.Default
                MessageBox.Show("Exception reading xml file: " & ex.Message, "Error reading file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            Dim strError As String

            ' parse the file contents
            Dim objXmlDoc As XMLlib.XMLelement
            Try
                Dim objXml = New XMLlib.XMLclass
                objXmlDoc = objXml.Parse(strReadFile, False)
                If objXmlDoc Is Nothing Then
                    Globals.objMain.Cursor = Cursors.Default
                    MessageBox.Show("Unable to find head of xml file", "Bad xml file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' A non-empty result is an error text and stops the import before any message is
                ' touched.
                strError = ParseExportParameters(objXmlDoc)

                If strError <> "" Then
                    Globals.objMain.Cursor = Cursors.Default
                    MessageBox.Show(strError, "Bad xml file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return

                End If

            Catch
                Globals.objMain.Cursor = Cursors.Default
                Globals.Exceptions("ImportMessages.Import exception parsing parameters: " & Err.Description, True)
                MessageBox.Show("Error importing parameters: " & Err.Description, "Error importing", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try


            ' now parse the message list
            Try
                Dim objMessageList As XMLlib.XMLelement
                objMessageList = objXmlDoc.Find("message_list")
                If objMessageList Is Nothing Then
                    Globals.objMain.Cursor = Cursors.Default
                    MessageBox.Show("Unable to find message_list section of xml file", "Bad xml file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' Each child element is handled as one message. The first failing message stops
                ' the loop, but messages saved before it stay in the databases.
                For Each objMessage As XMLlib.XMLelement In objMessageList.Elements("")
                    strError = ImportMessage(objMessage)
                    If strError <> "" Then
                        Globals.objMain.Cursor = Cursors.Default
                        MessageBox.Show(strError, "Error importing message", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                Next

            Catch
                Globals.objMain.Cursor = Cursors.Default
                Globals.Exceptions("ImportMessages.Import exception parsing message entries: " & Err.Description, True)
                MessageBox.Show("Error parsing message entries: " & Err.Description, "Error parsing messages", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try


            ' save the registries since the database code didnt
            Globals.objGlobalDatabase.WriteRegistry("Import")
            ' Both registries are written once, after the whole list, rather than once per
            ' message.
            Globals.objExpressDatabase.WriteRegistry("Import")


            'update the main display
            Dim strMessage As String = ""
            Try
                For Each strFolder As String In lstFolders
                    ' The count of 2 splits only at the first colon, so "Personal:a:b" gives
                    ' "Personal" and "a:b". Every entry was built with a colon, so strParts(1)
                    ' always exists.
                    Dim strParts() As String = strFolder.Split(New Char() {":"c}, 2)
                    Globals.objMain.UpdateFolder(strParts(0), strParts(1))
                    If strMessage <> "" Then
                        strMessage &= ","
                    End If

                    ' Fixed folders are listed bare and others get their type in brackets, giving
                    ' text such as "Inbox,(Personal) Drafts".
                    If strParts(0) <> "Fixed" Then
                        strMessage &= "(" & strParts(0) & ") "
                    End If
                    strMessage &= strParts(1)
                Next

            Catch
                Globals.objMain.Cursor = Cursors.Default
                Globals.Exceptions("ImportMessages.Import exception updating folders: " & Err.Description, True)
                MessageBox.Show("Error updating folders: " & Err.Description, "Error updating folders", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            Globals.objMain.Cursor = Cursors.Default
            Dim strExportDateAndTime As String

            ' The stored UTC export text is parsed with 1/1/1990 as the fallback argument, then
            ' formatted for the summary.
            strExportDateAndTime = FormatDate(ParseNetworkDate(strExportDateTime, #1/1/1990#, ""))
            MessageBox.Show("Completed message import." & vbCrLf _
                            & "Messages were exported by " & strExportCallsign & " on " & strExportDateAndTime & " (utc)" & vbCrLf _
                            & "Messages were imported into " & strMessage & vbCrLf _
                            & "Number of messages imported = " & intNumImported.ToString & vbCrLf _
                            & "Number of duplicates already in database = " & intNumDuplicates.ToString, _
                            "Import finished", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If
    End Sub

    Private Function ImportMessage(objXmlMsg As XMLlib.XMLelement) As String
        ' imports a single message from the xml definition
        ' returns "" if all OK.  else returns a message describing the error
        Dim strMessageID As String = objXmlMsg.ValueOf("id", "")
        ' A message without an id returns an error, which makes Import stop the whole run.
        If strMessageID = "" Then
            Return "Missing Message ID entry"
        End If

        ' Missing entries default to the fixed Inbox.
        Dim strFolderType As String = objXmlMsg.ValueOf("foldertype", "Fixed")
        Dim strFolder As String = objXmlMsg.ValueOf("folder", "Inbox")
        ' if the message is already in our database, then return silently and don't import it.
        If objExpressDatabase.MessageInRegister(strMessageID) OrElse objGlobalDatabase.MessageInRegister(strMessageID) Then
            ' Duplicates found in either database are only counted; returning "" lets Import
            ' continue with the next message.
            intNumDuplicates += 1
            Return ""
        End If

        Try

            Dim objMessage As New Message(strMessageID)
            objMessage.Mime = objXmlMsg.ValueOf("mime", "")
            ' The mime block is the only required content, and DecodeMime below works from it.
            If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
                Return "Missing mime block for message"
            End If
            objMessage.DownloadServer = objXmlMsg.ValueOf("downloadserver", "")
            objMessage.MessageServer = objXmlMsg.ValueOf("messageserver", "")
            ' Convert.ToBoolean accepts only "True" or "False" in any case. Other text throws, and
            ' the Catch turns it into an error string.
            objMessage.PeerToPeer = Convert.ToBoolean(objXmlMsg.ValueOf("peertopeer", "False"))
            objMessage.SOLRITRADestination = objXmlMsg.ValueOf("rmsdestination", "")
            objMessage.SOLRITRAOriginator = objXmlMsg.ValueOf("rmsoriginator", "")
            objMessage.SOLRITRAPath = RemoveControl(objXmlMsg.ValueOf("rmspath", ""))
            objMessage.Location = RemoveControl(objXmlMsg.ValueOf("location", ""))
            objMessage.RoutingFlag = objXmlMsg.ValueOf("routingflag", "")
            objMessage.Unread = Convert.ToBoolean(objXmlMsg.ValueOf("unread", "False"))
            objMessage.Forwarded = objXmlMsg.ValueOf("forwarded", "")
            objMessage.Replied = objXmlMsg.ValueOf("replied", "")
            objMessage.Acknowledged = objXmlMsg.ValueOf("acknowledged", "")
            objMessage.AttachmentsOpened = objXmlMsg.ValueOf("attachmentsopened", "")
            ' A non-numeric flags value throws here and fails the message the same way.
            objMessage.Flags = Convert.ToInt32(objXmlMsg.ValueOf("flags", "0"))
            ' The mime is decoded only after all stored fields are assigned.
            objMessage.DecodeMime()

            strFolderType = objXmlMsg.ValueOf("foldertype", "Fixed")
            strFolder = objXmlMsg.ValueOf("folder", "Inbox")

            ' do it
            If strFolderType = "Global" Then
                ' The global or personal folder is made before saving so the save has a target
                ' folder.
                objGlobalDatabase.MakeGlobalFolder(strFolder)
                objGlobalDatabase.SaveMessage(objMessage, strFolder, False)
            ElseIf strFolderType = "Personal" Then
                objExpressDatabase.MakePersonalFolder(strFolder)
                objExpressDatabase.SaveMessage(objMessage, strFolder, False, False)
            Else

                ' For fixed folders, the last SaveMessage argument is True only for "Inbox" or
                ' "Read Items", matched without regard to case.
                Dim blnOutbound As Boolean = (strFolder = "Inbox") Or (strFolder = "Read Items")
                objExpressDatabase.SaveMessage(objMessage, strFolder, False, blnOutbound)
            End If

            ' The key uses the same "Type:Folder" form that Import splits on the colon.
            Dim strFullFolderType = strFolderType & ":" & strFolder
            If Not lstFolders.Contains(strFullFolderType) Then
                lstFolders.Add(strFullFolderType) ' keep track of our folders for updating the main
            End If

            intNumImported += 1
            Return ""

        Catch
            Exceptions("ImportMessage exception: " & Err.Description, True)
            ' The error text goes back to Import, which shows it and ends the import.
            Return Err.Description
        End Try
    End Function

    Private Function ParseExportParameters(objExport As XMLlib.XMLelement) As String
        ' find and validate the export parameters.
        ' returns "" if no errors.  else returns an error string
        Dim objExportParameters As XMLlib.XMLelement
        objExportParameters = objExport.Find("export_parameters")
        If objExportParameters Is Nothing Then
            Return "Unable to find export_parameters section of xml file"
        End If

        ' Only the section's presence is checked; missing entries become empty strings and are not
        ' rejected.
        strExportProgramVersion = objExportParameters.ValueOf("tortatra_express_version", "")
        strExportDateTime = objExportParameters.ValueOf("export_datetime_utc", "")
        strExportCallsign = objExportParameters.ValueOf("callsign", "")

        Return ""
    End Function


End Class

Option Compare Text
Imports XMLlib

''' <summary>
''' Writes messages to an XML file that ImportMessages reads back: export_parameters (program
''' version, UTC time, callsign) and a message_list with one message block per MID holding its
''' folder, folder type, register flags and MIME. An archive may delete the messages once written.
''' </summary>
Public Class ExportMessages

    Public Sub Export(lstMessages As List(Of ExportMessage), blnArchive As Boolean, blnDeleteAfterArchive As Boolean)

        Dim strFileName As String
        Dim objDateRange As New DateRangeSelection

        If blnArchive Then
            Dim objDialog As New DialogArchiveMessagesFileName
            If objDialog.ShowDialog <> DialogResult.OK Then Exit Sub
            strFileName = objDialog.strFileName
        Else
            Dim objDialog As New DialogExportMessagesFileName(lstMessages)
            If objDialog.ShowDialog <> DialogResult.OK Then Exit Sub
            strFileName = objDialog.strFileName
            objDateRange = objDialog.objDateRange
        End If

        Dim lstExported As New List(Of ExportMessage)
        Dim objXml As New XMLclass
        objXml.BeginRecord(2)
        objXml.BeginBlock("SOLRITRA_Express_Message_Export")
        objXml.BeginBlock("export_parameters")
        objXml.AddElement("tortatra_express_version", Application.ProductVersion)
        objXml.AddElement("export_datetime_utc", FormatNetworkDate(Date.UtcNow))
        objXml.AddElement("callsign", CallsignAndQualifier())
        objXml.EndBlock()
        objXml.BeginBlock("message_list")

        For Each objExport As ExportMessage In lstMessages
            ' The archive list carries no dates, and an unset range lets every date through
            If Not objDateRange.CheckDate(objExport.dttDate) Then Continue For
            Dim objReg As RegisterEntry = objExpressDatabase.GetRegisterEntry(objExport.strMessageId)
            If objReg.MessageId = "" Then Continue For

            objXml.BeginBlock("message")
            objXml.AddElement("id", objReg.MessageId)
            objXml.AddElement("foldertype", objExport.strFolderType)
            objXml.AddElement("folder", objExport.strFolder)
            objXml.AddElement("downloadserver", objReg.DownloadServer & "")
            objXml.AddElement("messageserver", objReg.MessageServer & "")
            objXml.AddElement("peertopeer", If(objReg.PeerToPeer = "True", "True", "False"))
            objXml.AddElement("rmsdestination", objReg.SOLRITRADestination & "")
            objXml.AddElement("rmsoriginator", objReg.SOLRITRAOriginator & "")
            objXml.AddElement("rmspath", objReg.SOLRITRAPath & "")
            objXml.AddElement("location", objReg.Location & "")
            objXml.AddElement("routingflag", objReg.RoutingFlag & "")
            objXml.AddElement("unread", If(objReg.Unread = "True", "True", "False"))
            objXml.AddElement("forwarded", objReg.Forwarded & "")
            objXml.AddElement("replied", objReg.Replied & "")
            objXml.AddElement("acknowledged", objReg.Acknowledged & "")
            objXml.AddElement("attachmentsopened", objReg.AttachmentsOpened & "")
            objXml.AddElement("flags", objReg.Flags.ToString)
            objXml.AddElement("mime", objExpressDatabase.GetMime(objExport.strMessageId))
            objXml.EndBlock()
            lstExported.Add(objExport)
        Next objExport

        objXml.EndBlock()
        objXml.EndBlock()

        Try
            IO.File.WriteAllText(strFileName, objXml.EndRecord())
        Catch ex As Exception
            MessageBox.Show("Unable to write " & strFileName & ": " & ex.Message, "Export error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        If blnArchive AndAlso blnDeleteAfterArchive Then
            Dim lstFolders As New List(Of String)
            For Each objExport As ExportMessage In lstExported
                objExpressDatabase.RemoveMessage(objExport.strMessageId, False)
                If Not lstFolders.Contains(objExport.strFolderType & ":" & objExport.strFolder) Then lstFolders.Add(objExport.strFolderType & ":" & objExport.strFolder)
            Next objExport
            objExpressDatabase.WriteRegistry("Archive")
            objGlobalDatabase.WriteRegistry("Archive")
            For Each strEntry As String In lstFolders
                objMain.UpdateFolder(strEntry.Split(":"c)(0), strEntry.Split(":"c)(1))
            Next strEntry
        End If

        MessageBox.Show(lstExported.Count.ToString & " messages were written to " & strFileName, If(blnArchive, "Archive finished", "Export finished"), MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

End Class

Option Compare Text
Imports System.IO
''' <summary>
''' The "Global Folders" store shared by every callsign. It keeps its register under
''' strExecutionDirectory + "Global Folders\" and inherits the register handling of ExpressDatabase.
''' The members below replace the ones that the personal store hands on to objGlobalDatabase, so
''' that they act on this store's own register and MIME files.
''' </summary>
Public Class GlobalDatabase
    Inherits ExpressDatabase

    Private Const strGlobalName As String = "Global Folders"

    ''' <summary>
    ''' ExpressDatabase.Initialize sets the shared personal folder paths while it loads, so they
    ''' are put back afterwards; the global paths are set from the same layout.
    ''' </summary>
    Public Shadows Sub Initialize()

        Dim strPersonal() As String = {strDataDirectory, strFormDataDirectory, strLogsDirectory, strMessagesDirectory, strMessagesBackupDirectory, strPartialsDirectory}

        strGlobalDirectory = strExecutionDirectory + strGlobalName + "\"
        strGlobalDataDirectory = strGlobalDirectory + "Data\"
        strGlobalDataBackupDirectory = strGlobalDataDirectory + "Backup\"
        strGlobalMessagesDirectory = strGlobalDirectory + "Messages\"
        strGlobalMessagesBackupDirectory = strGlobalDirectory + "MessagesBackup\"
        CreateCallsignFolders(strGlobalName)

        MyBase.Initialize(strGlobalName)

        strDataDirectory = strPersonal(0)
        strFormDataDirectory = strPersonal(1)
        strLogsDirectory = strPersonal(2)
        strMessagesDirectory = strPersonal(3)
        strMessagesBackupDirectory = strPersonal(4)
        strPartialsDirectory = strPersonal(5)

    End Sub

    Public Function IsGlobalMessage(strMessageId As String) As Boolean

        Return MessageInRegister(strMessageId)

    End Function

    ''' <summary>
    ''' The folder list in the INI file may hold an empty name, which is never a global folder.
    ''' </summary>
    Public Function IsGlobalFolder(strFolder As String) As Boolean

        For Each strItem As String In objINIFile.GetGlobalFolders()
            If strItem <> "" AndAlso strItem = strFolder Then Return True
        Next strItem

        Return False

    End Function

    Public Sub MakeGlobalFolder(strFolder As String)

        ' Adds the folder to the global folders list in the INI file if it is not there
        Dim lstFolders As List(Of String) = objINIFile.GetGlobalFolders()

        If Not lstFolders.Contains(strFolder) Then
            lstFolders.Add(strFolder)
            objINIFile.SetGlobalFolders(lstFolders)
            objINIFile.Flush()
            Main.InitializeFolderLists(strFolder)
        End If

    End Sub

    Public Shadows Sub WaitForRegistryWrite()

        ' A write under objDatabaseLock waits for a running flush and leaves nothing pending.
        WriteRegistry("WaitForRegistryWrite")

    End Sub

    Public Shadows Function GetMime(strMessageId As String) As String

        Try
            If File.Exists(strGlobalMessagesDirectory + CleanMID(strMessageId) + ".mime") Then
                Return File.ReadAllText(strGlobalMessagesDirectory + CleanMID(strMessageId) + ".mime")
            End If
        Catch
        End Try
        Return ""

    End Function

    Public Shadows Function GetFolderRegistryList(strFolderName As String) As List(Of RegisterEntry)

        Dim lstReturn As New List(Of RegisterEntry)

        SyncLock objDatabaseLock
            For Each objItem In GetDicRegister()
                If strFolderName = "" OrElse objItem.Value.Folder.Trim = strFolderName.Trim Then lstReturn.Add(objItem.Value)
            Next objItem
        End SyncLock

        Return lstReturn

    End Function

    ''' <summary>
    ''' Called by the personal store when both the message and the new folder are global.
    ''' </summary>
    Public Shadows Sub ChangeFolder(strMessageId As String, strNewFolder As String, Optional blnFlushRegistry As Boolean = True)

        SyncLock objDatabaseLock
            Dim dicRegister As Dictionary(Of String, RegisterEntry) = GetDicRegister()
            If Not dicRegister.ContainsKey(strMessageId) Then Return
            Dim objReg As RegisterEntry = dicRegister(strMessageId)
            MessageEventLog("*** Message " + strMessageId + " moved from " + objReg.Folder + " to " + strNewFolder, True)
            objReg.Folder = strNewFolder
            dicRegister(strMessageId) = objReg
            ScheduleWriteRegistry()
            If blnFlushRegistry Then WriteRegistryNoLock("ChangeFolder")
        End SyncLock

    End Sub

    ''' <summary>
    ''' The messages of a removed global folder go to the personal "Deleted Items" folder.
    ''' </summary>
    Public Shadows Sub RemoveFolderEntries(strFolderName As String)

        For Each objReg As RegisterEntry In GetFolderRegistryList(strFolderName)
            objExpressDatabase.ChangeFolder(objReg.MessageId, "Deleted Items", False)
            objExpressDatabase.SetMessageSendPending(objReg.MessageId, False, False)
        Next objReg

        objExpressDatabase.WriteRegistry("RemoveFolderEntries")
        WriteRegistry("RemoveFolderEntries")

    End Sub

    Public Shadows Sub RemoveMessage(strMessageId As String, Optional blnFlushRegistry As Boolean = False)

        If strMessageId Is Nothing OrElse strMessageId = "" Then Return

        SyncLock objDatabaseLock
            GetDicRegister().Remove(strMessageId)
            ScheduleWriteRegistry()
            If blnFlushRegistry Then WriteRegistryNoLock("RemoveMessage")

            Dim strMimeFile As String = strGlobalMessagesDirectory + CleanMID(strMessageId) + ".mime"
            If File.Exists(strMimeFile) Then
                Try
                    File.Delete(strMimeFile)
                Catch
                End Try
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The personal store has already checked the subject; the event is recorded once.
    ''' </summary>
    Public Overloads Sub SetMessageEvent(strMessageId As String, strEvent As String, dttEventTime As Date, intFrequency As Integer, Optional blnWriteRegistry As Boolean = True)

        SyncLock objDatabaseLock
            Dim dicRegister As Dictionary(Of String, RegisterEntry) = GetDicRegister()
            If Not dicRegister.ContainsKey(strMessageId) Then Return
            Dim objReg As RegisterEntry = dicRegister(strMessageId)
            If objReg.EventAction <> "" Then Return
            objReg.EventAction = strEvent
            objReg.EventTime = dttEventTime
            objReg.Frequency = intFrequency
            dicRegister(strMessageId) = objReg
            If blnWriteRegistry Then ScheduleWriteRegistry()
            If objReg.PeerToPeer = "True" Or objReg.RoutingFlag = "R" Then blnNeedMessageLogging = True
        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes the MIME into the global Messages and MessagesBackup folders and adds a register
    ''' entry for a new MID, as the personal store does for its own folders.
    ''' </summary>
    Public Shadows Sub SaveMessage(objMessage As Message, strFolder As String, Optional blnEncodeMIME As Boolean = True)

        If objMessage Is Nothing OrElse objMessage.MessageId Is Nothing OrElse objMessage.MessageId = "" Then Return

        Try
            If blnEncodeMIME Then
                If Not objMessage.EncodeMime() Then
                    Exceptions("[GlobalDatabase.SaveMessage] Unable to encode MIME. Message not saved: " + objMessage.MessageId, True)
                    Return
                End If
                objMessage.B2AssembleMessage()
            End If

            File.WriteAllText(strGlobalMessagesDirectory + CleanMID(objMessage.MessageId) + ".mime", objMessage.Mime)
        Catch ex As Exception
            Exceptions("[GlobalDatabase.SaveMessage] Message not saved: " + objMessage.MessageId + " " + ex.Message, True)
            Return
        End Try

        Try
            File.WriteAllText(strGlobalMessagesBackupDirectory + CleanMID(objMessage.MessageId) + ".mime", objMessage.Mime)
        Catch ex As Exception
            Exceptions("[GlobalDatabase.SaveMessage] Backup MIME file was not stored: " + objMessage.MessageId + " " + ex.Message, True)
        End Try

        Dim strToDisplay As String = ""
        If objMessage.ToAddresses.Count + objMessage.CcAddresses.Count > 1 Then
            strToDisplay = objMessage.ToAddresses(0) + "..."
        ElseIf objMessage.ToAddresses.Count = 1 Then
            strToDisplay = objMessage.ToAddresses(0)
        End If

        Dim objReg As New RegisterEntry With {
            .MessageId = objMessage.MessageId, .Time = FormatTime(objMessage.MessageDate), .Sender = objMessage.Sender,
            .Source = If(objMessage.Source, ""), .SOLRITRAOriginator = If(objMessage.SOLRITRAOriginator, ""),
            .SOLRITRADestination = RemoveControl(If(objMessage.SOLRITRADestination, "")), .RoutingFlag = If(objMessage.RoutingFlag, ""),
            .SOLRITRAPath = RemoveControl(If(objMessage.SOLRITRAPath, "")), .Location = If(objMessage.Location, ""),
            .Forwarded = If(objMessage.Forwarded, ""), .Replied = If(objMessage.Replied, ""), .Acknowledged = If(objMessage.Acknowledged, ""),
            .AttachmentsOpened = If(objMessage.AttachmentsOpened, ""), .Precedence = CInt(objMessage.Precedence).ToString(),
            .Attachment = (objMessage.Attachments.Count > 0).ToString(), .Unread = objMessage.Unread.ToString(),
            .CSize = objMessage.FormattedSize.ToString(), .Subject = objSELSALORInterop.DecodeHeader(objMessage.Subject),
            .Folder = strFolder, .PeerToPeer = objMessage.PeerToPeer.ToString, .MessageServer = objMessage.MessageServer,
            .DownloadServer = objMessage.DownloadServer, .ToDisplay = strToDisplay, .Flags = objMessage.Flags,
            .EventAction = "", .EventTime = Date.UtcNow, .Frequency = 0}

        SyncLock objDatabaseLock
            If Not GetDicRegister().ContainsKey(objMessage.MessageId) Then
                GetDicRegister().Add(objMessage.MessageId, objReg)
                ScheduleWriteRegistry()
            End If
        End SyncLock

        MessageEventLog("*** Message " & objReg.MessageId & " posted to " & strFolder, True)

    End Sub

End Class

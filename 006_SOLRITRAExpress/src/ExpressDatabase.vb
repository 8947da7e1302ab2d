Option Compare Text
Imports System.IO
''' <summary>
''' Keeps one callsign's message store in memory and mirrors it to text files under the Data folder.
''' dicRegister mirrors Registry.txt, lstDestinations mirrors Destinations.txt, and contacts, group
''' addresses and seen MIDs each have their own file. Per-message calls look in the personal
''' register first and pass the call to objGlobalDatabase when the MID or folder belongs to the
''' global store. Under Option Compare Text, = and &lt;&gt; on strings ignore case here. Dictionary
''' keys, Contains, StartsWith and IndexOf still compare with case.
''' </summary>
Public Class ExpressDatabase
    Dim blnLocalUsersChanged As Boolean
    ''' <summary>
    ''' True while dicRegister holds changes that are not yet in Registry.txt. It is cleared after
    ''' WriteRegistryNoLock builds and writes the file, and when the register is loaded from disk.
    ''' </summary>
    Private blnNeedRegistryWrite As Boolean = False
    ''' <summary>
    ''' True from the moment QueueWriteRegistry starts a flush thread until WriteRegistryNoLock
    ''' finishes. WaitForRegistryWrite spins on it. The value is kept in an Integer through
    ''' Interlocked so that the flush thread and caller threads see the current value;
    ''' CompareExchange(x, 0, 0) is used as an atomic read.
    ''' </summary>
    Private Property blnRegistryWritePending As Boolean
        Get
            Return Threading.Interlocked.CompareExchange(Me.intRegistryWritePending, 0, 0) <> 0
        End Get
        Set(value As Boolean)
            Threading.Interlocked.Exchange(Me.intRegistryWritePending, If(value, 1, 0))
        End Set
    End Property

    ''' <summary>
    ''' Backing store for blnRegistryWritePending: 0 means no flush is running and any other value
    ''' means a flush thread is active.
    ''' </summary>
    Private intRegistryWritePending As Integer = 0

    ''' <summary>
    ''' Set by WriteRegistryFile when its last write of Registry.txt failed, so that
    ''' WriteRegistryNoLock keeps the register marked as changed.
    ''' </summary>
    Private blnRegistryFileWriteFailed As Boolean = False

    ''' <summary>
    ''' Set whenever dicContacts changes in a way that Contacts.txt does not yet reflect. Close
    ''' calls SaveContacts only while this is True.
    ''' </summary>
    Private blnContactsDirty As Boolean = False
    ''' <summary>
    ''' 0 while the database is open and 1 once Close has begun. The timer thread reads it through
    ''' Interlocked. Once it is set, ScheduleWriteRegistry and QueueWriteRegistry do nothing and
    ''' TimedFlush stops re-arming the timer.
    ''' </summary>
    Private intDatabaseClosing As Integer
    ''' <summary>
    ''' Age limit in days for seen MIDs. Older entries are dropped when Mids Seen.txt is loaded and
    ''' when PurgeMidsSeenTable rewrites it.
    ''' </summary>
    Private intMidExpirationDays As Integer = 60
    Private strContactsFilePath As String
    Private strDestinationsFilePath As String
    Private strGroupAddressFilePath As String
    Private strRegisterFilePath As String
    ''' <summary>
    ''' Data files that BackupOneDatabase copies into Data\Backup and RestoreOneDatabase copies
    ''' back. Every name must contain a ".", because both split the name at its first dot to put the
    ''' 14-digit stamp before the extension.
    ''' </summary>
    Private strDatabaseNames() As String = {
        "Registry.txt",
        "Contacts.txt",
        "Group Addresses.txt",
        "Mids Seen.txt",
        "Destinations.txt",
        "Grid Squares.txt",
        "SOLRITRA Channels.dat",
        "SOLRITRA VHF Channels.dat",
        "Packet Peer Stations.dat",
        "Pactor Peer Stations.dat",
        "MPS Available.dat",
        "Ardop P2P Favorites.dat",
        "Ardop SELSALOR Favorites.dat",
        "Vara FM P2P Favorites.dat",
        "Vara FM SELSALOR Favorites.dat",
        "Vara Peer Stations.dat",
        "Vara SELSALOR Favorites.dat",
        "SOLRITRA Path Indices.dat",
        "Pactor SELSALOR Favorites.dat",
        "Telnet P2P Favorites.dat",
        "Telnet P2P Allowed Stations.txt",
        "MeshNodes.txt",
        "Pactor P2P Favorites.dat",
        "Pactor SELSALOR Favorites.dat",
        "Telnet PostOffice Favorites.dat"
    }
    ''' <summary>
    ''' Contacts keyed by the upper-cased display name, not by the address. FindContact looks up by
    ''' that key, while FindContactEmail has to scan the values. The sorted order becomes the line
    ''' order of Contacts.txt.
    ''' </summary>
    Private dicContacts As SortedDictionary(Of String, ContactEntry) = New SortedDictionary(Of String, ContactEntry)
    ''' <summary>
    ''' Maps an upper-cased group name to its member addresses, joined by single spaces.
    ''' </summary>
    Private dicGroupAddresses As SortedDictionary(Of String, String) = New SortedDictionary(Of String, String)
    ''' <summary>
    ''' Maps each seen MID to the timestamp text recorded when it was first seen. AddMidSeen appends
    ''' new entries to Mids Seen.txt, and PurgeMidsSeenTable rewrites the whole file.
    ''' </summary>
    Private dicMidsSeen As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' The in-memory register of personal messages, keyed by MID. Registry.txt is rewritten from
    ''' this dictionary in full and never edited line by line.
    ''' </summary>
    Private dicRegister As Dictionary(Of String, RegisterEntry) = New Dictionary(Of String, RegisterEntry)
    ''' <summary>
    ''' Holds one entry per To or Cc address of each stored message. Destinations.txt mirrors this
    ''' list.
    ''' </summary>
    Private lstDestinations As List(Of DestinationEntry) = New List(Of DestinationEntry)
    ''' <summary>
    ''' Single-shot 2-second timer. TimedFlush re-enables it after each tick, so ticks never
    ''' overlap.
    ''' </summary>
    Private tmrFlush As Timers.Timer
    ''' <summary>
    ''' Makes TimedFlush's re-arming and Close's detaching of tmrFlush happen one at a time. This
    ''' keeps a tick that races Close from re-enabling a timer that is being disposed.
    ''' </summary>
    Private ReadOnly objFlushTimerLock As New Object
    ''' <summary>
    ''' Guards the closing flag, the scheduling of the flush deadline and the start of the flush
    ''' thread.
    ''' </summary>
    Private ReadOnly objRegistryFlushLock As New Object
    ''' <summary>
    ''' UTC time after which TimedFlush queues a registry write. Date.MaxValue means no write is
    ''' scheduled.
    ''' </summary>
    Private dttNextFlush As Date

    ''' <summary>
    ''' Must run before any other member, because it sets the global folder paths that every file
    ''' operation uses. Load order is register and destinations, then seen MIDs, then contacts
    ''' (which also turns qualifying group names into contacts), then group addresses. Any exception
    ''' is reported, and the flush timer is then never started.
    ''' </summary>
    Public Sub Initialize(strCallSign As String)

        Try
            Me.blnRegistryWritePending = False
            strDataDirectory = strExecutionDirectory + strCallSign + "\Data\"
            strFormDataDirectory = strExecutionDirectory + strCallSign + "\FormData\"
            strLogsDirectory = strExecutionDirectory + strCallSign + "\Logs\"
            strMessagesDirectory = strExecutionDirectory + strCallSign + "\Messages\"
            strMessagesBackupDirectory = strExecutionDirectory + strCallSign + "\MessagesBackup\"
            strPartialsDirectory = strExecutionDirectory + strCallSign + "\Partials\"
            strContactsFilePath = strDataDirectory & "Contacts.txt"
            strDestinationsFilePath = strDataDirectory & "Destinations.txt"
            strGroupAddressFilePath = strDataDirectory & "Group Addresses.txt"
            strRegisterFilePath = strDataDirectory & "Registry.txt"

            ' Creates the per-callsign folder tree for the active callsign and qualifier. FormData
            ' is created separately just below if it is missing.
            CreateCallsignFolders(CallsignAndQualifier())

            If Directory.Exists(strFormDataDirectory) = False Then
                Directory.CreateDirectory(strFormDataDirectory)
            End If

            Me.RefreshMessageTableEntries()
            Me.RefreshMidsSeenEntries()
            Me.RefreshContactsTableEntries()
            Me.LoadGroupAddresses()

            ' Loading the tables does not count as a change. The flag is reset so that the first
            ' timer tick does not rewrite an unchanged file.
            Me.blnNeedRegistryWrite = False

            ' No flush is scheduled until the first change calls ScheduleWriteRegistry.
            Me.dttNextFlush = Date.MaxValue

            ' Perform a database scrub at most once a day at application startup 

            Dim dttLastScrub As Date = ParseNetworkDate(objINIFile.GetString(strCallSign, "Last database scrub", "20000101000000"),
                                                       New Date(1990, 1, 1), "")

            ' Both the default stamp and the fallback date are years old, so the first start
            ' always scrubs. Example: a scrub 30 hours ago gives 1.25 days, which is above 1.0, so
            ' a scrub runs; 20 hours ago gives 0.83, so it is skipped. The stamp is written only
            ' after all four passes return, so an exception escaping them leaves the old stamp in
            ' place and the scrub runs again at the next start.
            If (Date.UtcNow - dttLastScrub).TotalDays > 1.0 Then
                Me.ScrubDatabase()
                Me.PurgeDeletedItemsTable()
                PurgeOldPartialInboundFiles()
                Me.PurgeMidsSeenTable()
                objINIFile.WriteString(strCallSign, "Last database scrub", FormatNetworkDate(Date.UtcNow))
            End If


            ' The timer starts only after the scrub and purges, so their register writes happen
            ' synchronously before any background flush can run.
            Me.tmrFlush = New Timers.Timer(2000)
            Me.tmrFlush.AutoReset = False
            AddHandler Me.tmrFlush.Elapsed, AddressOf TimedFlush
            Me.tmrFlush.Enabled = True

        Catch ex As Exception
            ' On failure the timer is never created, so registry changes reach disk only through
            ' explicit writes and Close.
            Exceptions("[ExprssDatabase.Initialize] Exception: " + Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the live dictionary without taking a lock. Enumeration elsewhere in this class is
    ''' done while holding objDatabaseLock.
    ''' </summary>
    Public Function GetDicRegister() As Dictionary(Of String, RegisterEntry)
        Return dicRegister
    End Function
    ''' <summary>
    ''' Compares with =, so under Option Compare Text a folder name differing only in case still
    ''' counts as fixed.
    ''' </summary>
    Public Function IsFixedFolder(strFolderName As String) As Boolean

        For Each strItem As String In strFixedFolders
            If strItem = strFolderName Then
                Return True
            End If
        Next strItem

        Return False

    End Function
    ''' <summary>
    ''' Stores or replaces a contact under its upper-cased display name. It returns False when an
    ''' existing contact with the same name was replaced, and True when the contact is new or was
    ''' skipped. INQUIRY and CHANNELS are never stored. Addresses containing "@" are lower-cased and
    ''' all others upper-cased, and the contact's date is set to now. Example: contact " ab1cd "
    ''' with no name gives contact "AB1CD", name "ab1cd" and key "AB1CD".
    ''' </summary>
    Public Function AddContact(objContact As ContactEntry) As Boolean

        ' Returns True if the contact is a duplicate


        Dim blnReturn As Boolean = True

        SyncLock objDatabaseLock

            objContact.strContact = objContact.strContact.Trim()

            ' The name defaults from the trimmed contact before its case is changed, so the
            ' display name keeps the case it was entered in.
            If objContact.strName = "" Then
                objContact.strName = objContact.strContact
            End If

            ' Uses <> under Option Compare Text, so any spelling of these two words in any case is
            ' skipped.
            If objContact.strContact.ToUpper <> "INQUIRY" And objContact.strContact.ToUpper <> "CHANNELS" Then
                If objContact.strContact.IndexOf("@") <> -1 Then
                    objContact.strContact = objContact.strContact.ToLower
                Else
                    objContact.strContact = objContact.strContact.ToUpper
                End If

                ' Any earlier contact with the same upper-cased name is replaced. Its date is
                ' reset to now as well.
                If dicContacts.ContainsKey(objContact.strName.ToUpper) Then
                    dicContacts.Remove(objContact.strName.ToUpper)
                    blnReturn = False
                End If
                objContact.objDate = Date.UtcNow
                dicContacts.Add(objContact.strName.ToUpper, objContact)
                ' Marks the contacts dirty so that Close writes Contacts.txt.
                blnContactsDirty = True
            End If

        End SyncLock

        Return blnReturn

    End Function
    ''' <summary>
    ''' Looks a contact up by display name after trimming and upper-casing it. Returns Nothing for a
    ''' null name or an unknown name.
    ''' </summary>
    Public Function FindContact(strName As String) As ContactEntry

        If strName Is Nothing Then
            Return Nothing
        End If

        Dim objReturn As ContactEntry = Nothing

        strName = strName.Trim().ToUpper()

        SyncLock objDatabaseLock

            If dicContacts.ContainsKey(strName) Then
                objReturn = dicContacts.Item(strName)
            End If

        End SyncLock

        Return objReturn

    End Function
    ''' <summary>
    ''' Scans every contact and compares the stored address with the trimmed argument, ignoring
    ''' case. It iterates the contacts of Globals.objExpressDatabase rather than Me. Returning
    ''' inside the SyncLock still releases the lock.
    ''' </summary>
    Public Function FindContactEmail(strContact As String) As ContactEntry

        SyncLock objDatabaseLock

            For Each objItem In Globals.objExpressDatabase.GetContacts
                Dim objContact As ContactEntry = objItem.Value
                If objContact IsNot Nothing Then
                    If objContact.strContact.ToUpper = strContact.Trim.ToUpper Then
                        Return objContact
                    End If
                End If
            Next

        End SyncLock

        Return Nothing

    End Function
    ''' <summary>
    ''' Records only the first sighting of a MID. That sighting is appended to Mids Seen.txt as MID,
    ''' Chr(1), timestamp and CRLF, so the file grows until PurgeMidsSeenTable rewrites it. The key
    ''' is stored exactly as passed, while the loaders upper-case keys from the file. If the append
    ''' fails, a message box is shown but the in-memory entry stays.
    ''' </summary>
    Public Sub AddMidSeen(strMid As String)

        SyncLock objDatabaseLock

            Dim strTimestamp As String = Timestamp()

            If dicMidsSeen.ContainsKey(strMid) = False Then
                dicMidsSeen.Add(strMid, strTimestamp)

                Dim strRecord As String = strMid + Chr(1) + strTimestamp + vbCrLf
                Try
                    File.AppendAllText(strDataDirectory + "Mids Seen.txt", strRecord)
                Catch
                    MsgBox("[AddMidSeen] Unable to create Mids Seen.txt: " + Err.Description)
                End Try
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Moves a message between folders, crossing between the personal and global stores when
    ''' needed. Pending flushes of both stores are awaited first so that neither register is being
    ''' rewritten while the move runs. With blnFlushRegistry False, the change waits for the timed
    ''' flush.
    ''' </summary>
    Public Sub ChangeFolder(strMessageId As String, strNewFolder As String, Optional blnFlushRegistry As Boolean = True)

        ' Change the name of the folder that a message is assigned to

        ' Flush the registers

        Me.WaitForRegistryWrite()
        objGlobalDatabase.WaitForRegistryWrite()

        Dim blnMessageIsGlobal As Boolean = objGlobalDatabase.IsGlobalMessage(strMessageId)
        Dim blnFolderIsGlobal As Boolean = objGlobalDatabase.IsGlobalFolder(strNewFolder)
        ' Four cases. If both the message and the folder are global, the global store handles the
        ' move. If only the folder is global, the message is copied in and then removed here. If
        ' only the message is global, it is copied out. If neither is global, only the personal
        ' register entry changes.
        If blnMessageIsGlobal And blnFolderIsGlobal Then
            objGlobalDatabase.ChangeFolder(strMessageId, strNewFolder, blnFlushRegistry)
            Return
        ElseIf blnFolderIsGlobal Then
            MoveToGlobalFolder(strMessageId, strNewFolder, blnFlushRegistry)
            Return
        ElseIf blnMessageIsGlobal Then
            MoveFromGlobalFolder(strMessageId, strNewFolder, blnFlushRegistry)
            Return
        End If

        SyncLock objDatabaseLock

            Try
                ' A MID missing from the register throws KeyNotFoundException. The catch below
                ' logs it together with the target folder, and nothing changes.
                Dim objReg As RegisterEntry = dicRegister(strMessageId)
                MessageEventLog("*** Message " + strMessageId + " moved from " + objReg.Folder + " to " + strNewFolder, True)
                objReg.Folder = strNewFolder
                ' Remove followed by Add writes the modified entry back into the dictionary under
                ' the same MID. The same pattern appears in every setter below.
                dicRegister.Remove(strMessageId)
                dicRegister.Add(strMessageId, objReg)
                Me.blnNeedRegistryWrite = True
                Me.ScheduleWriteRegistry()
                ' Re-reads the entry through IsMIDInFolder as a consistency check. A mismatch is
                ' only logged.
                If Not IsMIDInFolder(strMessageId, strNewFolder) Then Exceptions("[ExpressDatabase.ChangeFolder] MID: " + strMessageId + " not found in folder " + strNewFolder, True)

                ' When True, Registry.txt is rewritten at once instead of at the 15-second
                ' deadline. RemoveFolderEntries passes False for each message and writes once at
                ' the end.
                If blnFlushRegistry Then WriteRegistryNoLock("ChangeFolder")

            Catch
                Exceptions("[ExpressDatabase.ChangeFolders] " + Err.Description, True)
                Exceptions("[ExpressDatabase.ChangeFolders] " + strMessageId + " " + strNewFolder, True)
            End Try

        End SyncLock

    End Sub
    ''' <summary>
    ''' The INI value is a ";"-separated list. Contains on the array is an exact, case-sensitive
    ''' match, unlike the = comparisons elsewhere in this class.
    ''' </summary>
    Public Function IsPersonalFolder(strFolderName As String) As Boolean

        Dim strPersonalFolders() As String
        strPersonalFolders = objINIFile.GetPersonalFolders.Split(";")
        If strPersonalFolders.Contains(strFolderName) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The personal MIME is decoded into a full Message, saved into the global store (which encodes
    ''' its MIME again), and only then removed here. If decoding fails or the global save throws,
    ''' the personal copy stays where it was.
    ''' </summary>
    Private Sub MoveToGlobalFolder(strMessageId As String, strNewFolder As String, blnFlushRegistery As Boolean)

        ' Change the name of the folder that a message is assigned to
        ' The current folder is in a personal database and the target folder is in the global database

        SyncLock objDatabaseLock

            Try

                Dim objMessage As New Message
                objMessage.Mime = GetMime(strMessageId)

                If Not objMessage.DecodeMime() Then
                    Exceptions("[ExpressDatabase.MoveToGlobalFolder] MIME decoding failed. Original message was not moved: " + strMessageId, True)
                    Return
                End If

                CopyRegisterState(Me, strMessageId, objMessage)
                objGlobalDatabase.SaveMessage(objMessage, strNewFolder, True)
                ' Deletes the personal register entry, its destination entries and its MIME file,
                ' flushing the register when asked.
                RemovePersonalMessage(strMessageId, blnFlushRegistery)
            Catch
                Exceptions("[ExpressDatabase.ChangeFolders] " + Err.Description, True)
                Exceptions("[ExpressDatabase.ChangeFolders] " + strMessageId + " " + strNewFolder, True)
            End Try

        End SyncLock

    End Sub
    ''' <summary>
    ''' Decodes the global MIME and saves it into the personal store through SaveMessage, which
    ''' encodes it again and adds the register entry. The global copy is then removed without a
    ''' global flush. The personal register, which now holds the new entry, is flushed only when
    ''' requested.
    ''' </summary>
    Private Sub MoveFromGlobalFolder(strMessageId As String, strNewFolder As String, blnFlushRegistery As Boolean)

        ' Change the name of the folder that a message is assigned to
        ' The current folder is in the global database and the target folder is in a personal database

        SyncLock objDatabaseLock

            Try

                Dim objMessage As New Message
                objMessage.Mime = objGlobalDatabase.GetMime(strMessageId)

                If Not objMessage.DecodeMime() Then
                    Exceptions("[ExpressDatabase.MoveFromGlobalFolder] MIME decoding failed. Original message was not moved: " + strMessageId, True)
                    Return
                End If

                CopyRegisterState(objGlobalDatabase, strMessageId, objMessage)
                SaveMessage(objMessage, strNewFolder)
                objGlobalDatabase.RemoveMessage(strMessageId, False)
                If blnFlushRegistery Then WriteRegistryNoLock("RemoveMessage")
            Catch
                Exceptions("[ExpressDatabase.ChangeFolders] " + Err.Description, True)
                Exceptions("[ExpressDatabase.ChangeFolders] " + strMessageId + " " + strNewFolder, True)
            End Try

        End SyncLock

    End Sub
    ''' <summary>
    ''' Puts the register state of a message in objSource (read, replied, forwarded, acknowledged and
    ''' attachments-opened, the sent-ack and log flags, the download server) on the decoded message,
    ''' which a move between the personal and the global store saves again.
    ''' </summary>
    Private Shared Sub CopyRegisterState(objSource As ExpressDatabase, strMessageId As String, objMessage As Message)

        objMessage.Unread = objSource.MessageUnread(strMessageId)
        objMessage.Replied = objSource.MessageReplied(strMessageId).ToString
        objMessage.Forwarded = objSource.MessageForwarded(strMessageId).ToString
        objMessage.Acknowledged = objSource.MessageAcknowledged(strMessageId).ToString
        objMessage.AttachmentsOpened = objSource.MessageAttachmentsOpened(strMessageId).ToString
        objMessage.Flags = objSource.dicRegister(strMessageId).Flags
        objMessage.DownloadServer = objSource.GetDownloadServer(strMessageId)

    End Sub
    ''' <summary>
    ''' Unread is stored as text and converted with CBool. A value CBool cannot convert is logged,
    ''' and the function then falls through to return the default False. MIDs unknown to both stores
    ''' also give False.
    ''' </summary>
    Public Function MessageUnread(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return CBool(dicRegister(strMessageId).Unread)
                Catch
                    Exceptions("[ExpressDatabase.GetMessageUnreadState] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetMessageUnreadState] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageUnread(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' The setters below follow one pattern. The Boolean becomes "True" or "False", the register is
    ''' touched only when the stored text differs, and a flush is then scheduled. Repeated calls
    ''' with the same value therefore cause no disk writes. Only marking a message as read is
    ''' logged.
    ''' </summary>
    Public Sub SetMessageUnread(strMessageId As String, blnUnread As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()


        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strUnread As String

                    If blnUnread Then
                        strUnread = "True"
                    Else
                        strUnread = "False"
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Unread <> strUnread Then
                        objReg.Unread = strUnread
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                        If blnUnread = False Then MessageEventLog("*** Message " + strMessageId + " has been viewed", True)
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageUnread2] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageUnread2] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageUnread(strMessageId, blnUnread)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Under Option Compare Text any case of "True" counts as replied. Any other text, including
    ''' empty, reads as False.
    ''' </summary>
    Public Function MessageReplied(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Replied = "True")
                Catch
                    Exceptions("[ExpressDatabase.GetMessageReplied] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetMessageReplied] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageReplied(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Sets blnNeedRegistryWrite but does not schedule a deadline. The new value reaches disk with
    ''' the next change that calls ScheduleWriteRegistry, or with any explicit write.
    ''' </summary>
    Public Sub SetToDisplay(strMessageId As String, strToDisplay As String)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If strToDisplay <> objReg.ToDisplay Then
                        objReg.ToDisplay = strToDisplay
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        Me.blnNeedRegistryWrite = True
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetToDisplay] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetToDisplay] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetToDisplay(strMessageId, strToDisplay)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Records the replied state, logging only when a reply is marked. The global store handles
    ''' MIDs it owns.
    ''' </summary>
    Public Sub SetMessageReplied(strMessageId As String, blnReplied As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strReplied As String

                    If blnReplied Then
                        strReplied = "True"
                    Else
                        strReplied = "False"
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Replied <> strReplied Then
                        objReg.Replied = strReplied
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                        If blnReplied Then MessageEventLog("*** Message " + strMessageId + " has had a reply posted", True)
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageReplied2] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageReplied2] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageReplied(strMessageId, blnReplied)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Reads the acknowledged flag; any case of "True" counts. Unknown MIDs give False.
    ''' </summary>
    Public Function MessageAcknowledged(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Acknowledged = "True")
                Catch
                    Exceptions("[ExpressDatabase.MessageAcknowledged] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.MessageAcknowledged] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageAcknowledged(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Returns True only when this call actually changed the flag, either here or as reported by
    ''' the global store. CheckAcknowledgement relies on this to call MessageSent once per
    ''' acknowledged message, not once per duplicate ACK.
    ''' </summary>
    Public Function SetMessageAcknowledged(strMessageId As String, blnAcknowledged As Boolean) As Boolean

        Dim blnChanged As Boolean = False

        ' At startup check if there is an ACK or a disconnected message waiting to be sent as a reply

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strAcknowledged As String

                    If blnAcknowledged Then
                        strAcknowledged = "True"
                    Else
                        strAcknowledged = "False"
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Acknowledged <> strAcknowledged Then
                        objReg.Acknowledged = strAcknowledged
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                        blnChanged = True
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageAcknowledged2] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageAcknowledged2] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                blnChanged = objGlobalDatabase.SetMessageAcknowledged(strMessageId, blnAcknowledged)
            End If

        End SyncLock

        Return blnChanged

    End Function
    ''' <summary>
    ''' Reads the forwarded flag stored as text. Unknown MIDs give False.
    ''' </summary>
    Public Function MessageForwarded(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Forwarded = "True")
                Catch
                    Exceptions("[ExpressDatabase.SetMessageForwarded] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageForwarded] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageForwarded(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Changes the forwarded flag only when it differs, then schedules a timed flush.
    ''' </summary>
    Public Sub SetMessageForwarded(strMessageId As String, blnForwarded As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strForwarded As String

                    If blnForwarded Then
                        strForwarded = "True"
                    Else
                        strForwarded = "False"
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Forwarded <> strForwarded Then
                        objReg.Forwarded = strForwarded
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageForwarded2] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageForwarded2] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageForwarded(strMessageId, blnForwarded)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Reads the send-pending flag that marks a message as waiting to be sent.
    ''' </summary>
    Public Function MessageSendPending(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).SendPending = "True")
                Catch
                    Exceptions("[ExpressDatabase.SetMessageSendPending] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageSendPending] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageSendPending(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Unlike the other setters, this writes Registry.txt immediately when the value changes,
    ''' unless blnWriteRegistry is False. A message queued or dequeued for sending is therefore on
    ''' disk before the call returns. RemoveFolderEntries passes False and writes once at the end.
    ''' </summary>
    Public Sub SetMessageSendPending(strMessageId As String, blnSendPending As Boolean, Optional blnWriteRegistry As Boolean = True)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        ' Get locks on the registry and monitor
        WaitForRegistryWrite()

        ' Change the send pending state of a message
        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strSend As String

                    If blnSendPending Then
                        strSend = "True"
                    Else
                        strSend = "False"
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.SendPending <> strSend Then
                        objReg.SendPending = strSend
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                        If blnWriteRegistry Then WriteRegistryNoLock("SetMessageSendPending2")
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageSendPending2] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageSendPending2] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageSendPending(strMessageId, blnSendPending, blnWriteRegistry)
            End If


        End SyncLock

    End Sub
    ''' <summary>
    ''' Records only the first event for a message; later calls are ignored once EventAction is
    ''' non-empty. With blnWriteRegistry False, the change is marked but no deadline is scheduled.
    ''' P2P messages and routing flag R also set the global blnNeedMessageLogging, so the logging
    ''' pass that uses GetMessagesNeedingToBeLogged picks them up.
    ''' </summary>
    Public Sub SetMessageEvent(objMessage As Message, strMessageId As String, strEvent As String, dttEventTime As Date, intFrequency As Integer, Optional blnWriteRegistry As Boolean = True)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return
        ' String.Contains ignores Option Compare Text, so these subject markers must appear in
        ' upper case to be skipped.
        If objMessage.Subject.Contains("CMSWEBSVC") Or objMessage.Subject.Contains("WLWWEBSVC") Or objMessage.Subject.Contains("OPTIONS") Then Return ' Do not set events for express Web services queries

        ' Only the subject was needed, so the local reference is dropped. The global store is
        ' called without the message.
        objMessage = Nothing

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.EventAction = "" Then
                        objReg.EventAction = strEvent
                        objReg.EventTime = dttEventTime
                        objReg.Frequency = intFrequency
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        Me.blnNeedRegistryWrite = True
                        If blnWriteRegistry Then ScheduleWriteRegistry()
                        If objReg.PeerToPeer = "True" Or objReg.RoutingFlag = "R" Then blnNeedMessageLogging = True
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageEvent] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageEvent] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageEvent(strMessageId, strEvent, dttEventTime, intFrequency, blnWriteRegistry)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Attachment holds the text SaveMessage wrote from (Attachments.Count &gt; 0).ToString(), so
    ''' "True" means at least one attachment.
    ''' </summary>
    Public Function MessageHasAttachments(strMessageId As String) As Boolean

        If strMessageId Is Nothing Then Return False
        If strMessageId = "" Then Return False

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Attachment = "True")
                Catch
                    Exceptions("[ExpressDatabase.SetMessageHasAttachments] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageHasAttachments] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageHasAttachments(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Returns the stored routing flag, or "" when neither store knows the MID.
    ''' </summary>
    Public Function GetRoutingFlag(strMessageId As String) As String

        Dim strReturn As String = ""

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    strReturn = dicRegister(strMessageId).RoutingFlag
                Catch
                    Exceptions("[ExpressDatabase.GetRoutingFlag] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetRoutingFlag] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                strReturn = objGlobalDatabase.GetRoutingFlag(strMessageId)
            End If

        End SyncLock

        Return strReturn

    End Function
    ''' <summary>
    ''' Reads the stored P2P flag; any case of "True" counts. Unknown MIDs give False.
    ''' </summary>
    Public Function GetPeerToPeer(strMessageId As String) As Boolean

        Dim blnReturn As Boolean = False

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    blnReturn = (dicRegister(strMessageId).PeerToPeer = "True")
                Catch
                    Exceptions("[ExpressDatabase.GetPeerToPeer] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetPeerToPeer] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                blnReturn = objGlobalDatabase.GetPeerToPeer(strMessageId)
            End If

        End SyncLock

        Return blnReturn

    End Function
    ''' <summary>
    ''' True only when the message names a server that is not one of the four built-in server names.
    ''' An unknown MID yields "" and therefore False.
    ''' </summary>
    Public Function GetIsForPostOfficeServer(strMessageId As String) As Boolean

        Dim strServer As String = GetMessageServer(strMessageId)

        If strServer = "" Or strServer = strCMSMailServer Or strServer = strEmailMailServer Or strServer = strSOLRITRARelayROMailServer Or strServer = strSOLRITRARelayLocalMailServer Then
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Returns "" when neither store knows the MID.
    ''' </summary>
    Public Function GetMessageServer(strMessageId As String) As String

        Dim strReturn As String = ""

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    strReturn = dicRegister(strMessageId).MessageServer
                Catch
                    Exceptions("[ExpressDatabase.GetMessageServer] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetMessageServer] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                strReturn = objGlobalDatabase.GetMessageServer(strMessageId)
            End If

        End SyncLock

        Return strReturn

    End Function
    ''' <summary>
    ''' Subjects are stored already decoded by DecodeHeader in SaveMessage, so this returns display
    ''' text. Unknown MIDs give "".
    ''' </summary>
    Public Function GetSubject(strMessageId As String) As String

        Dim strReturn As String = ""

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    strReturn = dicRegister(strMessageId).Subject
                Catch
                    Exceptions("[ExpressDatabase.GetSubject] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetSubject] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                strReturn = objGlobalDatabase.GetSubject(strMessageId)
            Else
                strReturn = ""
            End If

        End SyncLock

        Return strReturn

    End Function
    ''' <summary>
    ''' Returns "" for MIDs unknown to both stores.
    ''' </summary>
    Public Function GetToDisplay(strMessageId As String) As String

        ' While only handling outgoing messages the "To Display" field was blank.
        ' It is now computed from the To and CC fields and entered by SaveMessage.

        Dim strReturn As String = ""

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    strReturn = dicRegister(strMessageId).ToDisplay
                Catch
                    Exceptions("[ExpressDatabase.GetToDisplay] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetToDisplay] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                strReturn = objGlobalDatabase.GetToDisplay(strMessageId)
            Else
                strReturn = ""
            End If

        End SyncLock

        Return strReturn

    End Function
    ''' <summary>
    ''' Returns the download server recorded when the message was saved, or "" for an unknown MID.
    ''' </summary>
    Public Function GetDownloadServer(strMessageId As String) As String

        Dim strReturn As String = ""

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    strReturn = dicRegister(strMessageId).DownloadServer
                Catch
                    Exceptions("[ExpressDatabase.GetDownloadServer] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.GetDownloadServer] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                strReturn = objGlobalDatabase.GetDownloadServer(strMessageId)
            Else
                strReturn = ""
            End If

        End SyncLock

        Return strReturn

    End Function
    ''' <summary>
    ''' Reads whether the attachments have been opened. Unknown MIDs give False.
    ''' </summary>
    Public Function MessageAttachmentsOpened(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).AttachmentsOpened = "True")
                Catch
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageAttachmentsOpened(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Changes the attachments-opened flag only when it differs, then schedules a timed flush.
    ''' </summary>
    Public Sub SetMessageAttachmentsOpened(strMessageId As String, blnAttachmentsOpened As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOpened As String

                    If blnAttachmentsOpened Then
                        strOpened = "True"
                    Else
                        strOpened = "False"
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.AttachmentsOpened <> strOpened Then
                        objReg.AttachmentsOpened = strOpened
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened2] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened2] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageAttachmentsOpened(strMessageId, blnAttachmentsOpened)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Sent-ACK is bit value 1 of Flags. Example: Flags 3 has the bit set and Flags 2 does not.
    ''' </summary>
    Public Function MessageSentAck(strMessageId As String) As Boolean

        If strMessageId Is Nothing Then Return False
        If strMessageId = "" Then Return False

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Flags And RegisterEntry.reSentAck) <> 0
                Catch
                    Exceptions("[ExpressDatabase.SentAck] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SendAck] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageSentAck(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' Clears bit 1 and ORs in the new value, so other bits survive. Example: Flags 3 with False
    ''' gives (3 And Not 1) Or 0 = 2; Flags 2 with True gives 3. Posting an ACK is logged.
    ''' </summary>
    Public Sub SetMessageSentAck(strMessageId As String, blnSentAck As Boolean)

        Dim intSent As Integer = 0

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    If blnSentAck Then
                        intSent = RegisterEntry.reSentAck
                    End If

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If (objReg.Flags And RegisterEntry.reSentAck) <> intSent Then
                        objReg.Flags = (objReg.Flags And Not RegisterEntry.reSentAck) Or intSent
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                        If blnSentAck Then MessageEventLog("*** Message " + strMessageId + " has had an ACK posted to be sent", True)
                    End If
                Catch
                    Exceptions("[ExpressDatabase.SetSentAck] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.SetSentAck] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageSentAck(strMessageId, blnSentAck)
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Uploaded-to-log is bit value 2 of Flags. GetMessagesNeedingToBeLogged skips messages that
    ''' have it.
    ''' </summary>
    Public Function MessageUploadedToLog(strMessageId As String) As Boolean

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Flags And RegisterEntry.reUploadedToLog) <> 0
                Catch
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageUploadedToLog(strMessageId)
            Else
                Return False
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' The default True sets bit 2. Example: Flags 1 gives (1 And Not 2) Or 2 = 3. Other bits are
    ''' kept.
    ''' </summary>
    Public Sub SetMessageUploadedToLog(strMessageId As String, Optional blnUploadedToLog As Boolean = True)

        Dim intUploaded As Integer = 0

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    If blnUploadedToLog Then intUploaded = RegisterEntry.reUploadedToLog

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If (objReg.Flags And RegisterEntry.reUploadedToLog) <> intUploaded Then
                        objReg.Flags = (objReg.Flags And Not RegisterEntry.reUploadedToLog) Or intUploaded
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                    End If
                Catch
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " + Err.Description, True)
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " + strMessageId, True)
                End Try
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageUploadedToLog(strMessageId, blnUploadedToLog)
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Sets the flush deadline 15 seconds ahead only when none is pending, so later changes do not
    ''' push it back. Example: a change at 0 s sets the deadline to 15 s, and a change at 10 s
    ''' leaves it at 15 s. With 2-second ticks, the write starts between 15 and about 17 seconds
    ''' after the first change. Does nothing once Close has begun.
    ''' </summary>
    Public Sub ScheduleWriteRegistry(Optional strCaller As String = "")

        SyncLock Me.objRegistryFlushLock

            If Me.intDatabaseClosing <> 0 Then
                Return
            ElseIf (Me.blnNeedRegistryWrite = False) Or (Me.dttNextFlush = Date.MaxValue) Then
                Me.blnNeedRegistryWrite = True
                Me.dttNextFlush = Date.UtcNow.AddSeconds(15)
            End If

        End SyncLock


    End Sub
    ''' <summary>
    ''' Starts at most one background flush. It does nothing when a flush is already running or when
    ''' nothing needs writing. The pending flag is set before the thread starts, so
    ''' WaitForRegistryWrite callers block from that point until the write finishes. A background
    ''' thread does not keep the process alive; Close does its own synchronous write.
    ''' </summary>
    Public Sub QueueWriteRegistry(Optional strCaller As String = "")

        SyncLock Me.objRegistryFlushLock

            If Me.intDatabaseClosing <> 0 Then
                Return
            ElseIf (Me.blnRegistryWritePending = True) OrElse (Me.blnNeedRegistryWrite = False) Then
                Return
            End If

            Me.blnRegistryWritePending = True

            thrRegistryFlush = New Threading.Thread(AddressOf Me.RegistryFlushThread)
            thrRegistryFlush.IsBackground = True
            thrRegistryFlush.Priority = Threading.ThreadPriority.BelowNormal
            thrRegistryFlush.Start()

        End SyncLock


    End Sub

    ''' <summary>
    ''' Runs on the flush thread. It takes objDatabaseLock through WriteRegistry and then clears the
    ''' global thread reference.
    ''' </summary>
    Private Sub RegistryFlushThread()

        WriteRegistry("RegistryFlushThread")
        thrRegistryFlush = Nothing

    End Sub

    ''' <summary>
    ''' Runs on a timer thread about every 2 seconds. It queues a flush once the deadline has passed
    ''' and re-arms the timer only while the database is open and the timer still exists. Example: a
    ''' deadline of 15 s and a tick at 16 s start a flush; a tick at 14 s only re-arms.
    ''' </summary>
    Private Sub TimedFlush(s As Object, e As System.Timers.ElapsedEventArgs)

        If Threading.Interlocked.CompareExchange(Me.intDatabaseClosing, 0, 0) = 0 Then
            If (Me.blnNeedRegistryWrite = True) AndAlso (Date.UtcNow >= Me.dttNextFlush) Then
                Me.QueueWriteRegistry("TimedFlush")
            End If

            SyncLock Me.objFlushTimerLock
                If Threading.Interlocked.CompareExchange(Me.intDatabaseClosing, 0, 0) = 0 AndAlso Me.tmrFlush IsNot Nothing Then
                    Me.tmrFlush.Enabled = True
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' For callers that do not already hold objDatabaseLock. SyncLock is re-entrant, so a caller
    ''' that holds it may use either form.
    ''' </summary>
    Public Sub WriteRegistry(strCaller As String)

        ' Write the entire standard registry database file to disk

        SyncLock objDatabaseLock
            WriteRegistryNoLock(strCaller)
        End SyncLock

    End Sub
    ''' <summary>
    ''' Enumerates dicRegister, so the caller must hold objDatabaseLock. Returns at once when
    ''' nothing has changed. Otherwise the whole file is rebuilt from the dictionary and rewritten.
    ''' </summary>
    Public Sub WriteRegistryNoLock(strCaller As String)


        If blnNeedRegistryWrite = False Then Return

        Dim dttStartTime As Date = Date.UtcNow

        ' Write the registry to disk
        Try

            Dim strBuilder As New Text.StringBuilder()

            ' Each record holds 22 fields separated by Chr(1). In order: MID, time, sender,
            ' source, precedence, options, size, subject, folder, originator, destination, path,
            ' routing flag, P2P, message server, download server, to-display, flags, event action,
            ' event time, frequency, location. TryParseRegisterRecord reads them by these
            ' positions, so the order must not change.
            For Each objItem In dicRegister
                Dim objReg As RegisterEntry = objItem.Value
                Dim strTime As String = objReg.Time
                Try
                    ' A time that cannot be parsed is replaced with now in the written text only,
                    ' so the record still has a usable time field when loaded. The dictionary
                    ' keeps the old value.
                    Dim dttCheck As Date = CDate(strTime)
                Catch
                    Exceptions("[WriteRegitryNoLock] Bad time value " + strTime + " for message " + objReg.MessageId, True)
                    strTime = FormatDate(Date.UtcNow)
                End Try
                strBuilder.Append(objReg.MessageId + Chr(1) + strTime + Chr(1) + objReg.Sender + Chr(1) + objReg.Source + Chr(1) + objReg.Precedence + Chr(1) + EncodeMessageOptions(objReg.Attachment, objReg.Unread, objReg.Replied, objReg.Forwarded, objReg.AttachmentsOpened, objReg.SendPending, objReg.Acknowledged) + Chr(1) + objReg.CSize + Chr(1) + objReg.Subject + Chr(1) + objReg.Folder + Chr(1) + objReg.SOLRITRAOriginator + Chr(1) + objReg.SOLRITRADestination + Chr(1) + objReg.SOLRITRAPath + Chr(1) + objReg.RoutingFlag + Chr(1) + objReg.PeerToPeer + Chr(1) + objReg.MessageServer + Chr(1) + objReg.DownloadServer + Chr(1) + objReg.ToDisplay + Chr(1) + objReg.Flags.ToString + Chr(1) + objReg.EventAction + Chr(1) + FormatNetworkDate(objReg.EventTime) + Chr(1) + objReg.Frequency.ToString + Chr(1) + objReg.Location + vbCrLf)
                objReg = Nothing
            Next objItem

            WriteRegistryFile(strBuilder.ToString(), strCaller)
            ' Cleared only after WriteRegistryFile has written the file. The caller
            ' holds objDatabaseLock, so no change can land in between, and any later change
            ' schedules a new deadline.
            If Not Me.blnRegistryFileWriteFailed Then
                Me.blnNeedRegistryWrite = False
                Me.dttNextFlush = Date.MaxValue
            End If

        Catch ex As Exception
            Exceptions("[ExpressDatabase.WriteRegistry] " + Err.Description, True)

        End Try

        ' We should not need to write to disk more than once every couple of minutes 
        Dim dblWriteSeconds As Double = (Date.UtcNow - dttStartTime).TotalSeconds

        ' Cleared at the end whether or not the write threw, so threads waiting in
        ' WaitForRegistryWrite are always released.
        Me.blnRegistryWritePending = False

    End Sub
    ''' <summary>
    ''' Recreates the Data folder if it has been removed, then overwrites the whole Registry.txt.
    ''' Errors are logged with the caller's name and are not thrown.
    ''' </summary>
    Public Sub WriteRegistryFile(strRegistry As String, strCaller As String)


        Me.blnRegistryFileWriteFailed = False
        Try

            If Directory.Exists(strDataDirectory) = False Then
                Directory.CreateDirectory(strDataDirectory)
            End If
            File.WriteAllText(strRegisterFilePath, strRegistry)

        Catch ex As Exception

            Exceptions("[ExpressDatabase.WriteRegistry] " & ex.Message & " called from: " & strCaller, True)
            Me.blnRegistryFileWriteFailed = True

        End Try


    End Sub
    ''' <summary>
    ''' Polls every 20 ms until the flush thread finishes. The flush thread needs objDatabaseLock to
    ''' finish and clear the flag, which is why the callers here wait before entering SyncLock
    ''' objDatabaseLock.
    ''' </summary>
    Private Sub WaitForRegistryWrite()

        Do While blnRegistryWritePending
            Threading.Thread.Sleep(20)
        Loop

    End Sub
    ''' <summary>
    ''' Rewrites all of Destinations.txt from the list, four Chr(1)-separated fields per line in the
    ''' order TryParseDestinationRecord reads them. SaveMessage, by contrast, only appends.
    ''' </summary>
    Public Sub WriteDestinations()


        Dim strBuilder As New Text.StringBuilder()

        For Each objDest In lstDestinations
            strBuilder.Append(objDest.MessageId + Chr(1) + objDest.Priority + Chr(1) + objDest.Destination + Chr(1) + objDest.ForwardedTo + vbCrLf)
        Next objDest

        Try
            File.WriteAllText(strDestinationsFilePath, strBuilder.ToString())
        Catch ex As Exception
            Exceptions("[ExpressDatabase.WriteDestinatons] " & ex.Message, True)
        End Try

    End Sub
    ''' <summary>
    ''' Only the first call does anything; later calls return at once. It stops scheduling, detaches
    ''' and disposes the timer, saves dirty contacts, and writes the register synchronously.
    ''' </summary>
    Public Sub Close()

        ' Write out the registry if necessary
        SyncLock Me.objRegistryFlushLock
            If Me.intDatabaseClosing <> 0 Then Return
            ' Set under objRegistryFlushLock, the same lock ScheduleWriteRegistry and
            ' QueueWriteRegistry check under, so neither can start new work after this line.
            Threading.Interlocked.Exchange(Me.intDatabaseClosing, 1)
        End SyncLock

        Dim localTimer As Timers.Timer = Nothing

        ' The timer is taken and its handler removed under the lock TimedFlush uses to re-arm, so
        ' a tick in progress cannot re-enable it.
        SyncLock Me.objFlushTimerLock
            If Me.tmrFlush IsNot Nothing Then
                localTimer = Me.tmrFlush
                RemoveHandler localTimer.Elapsed, AddressOf TimedFlush
                Me.tmrFlush = Nothing
            End If
        End SyncLock

        ' Disposed outside the lock, and any error is ignored, because the timer is no longer
        ' needed.
        If localTimer IsNot Nothing Then
            Try
                localTimer.Dispose()
            Catch
            End Try
        End If

        If blnContactsDirty Then SaveContacts()

        ' Works even though scheduling is now disabled, because WriteRegistryNoLock checks only
        ' blnNeedRegistryWrite.
        WriteRegistry("Close")

    End Sub
    ''' <summary>
    ''' Returns the live contacts dictionary. Enumeration elsewhere in this class happens under
    ''' objDatabaseLock.
    ''' </summary>
    Public ReadOnly Property GetContacts As SortedDictionary(Of String, ContactEntry)
        Get
            Return dicContacts
        End Get
    End Property

    ''' <summary>
    ''' Global folders are answered by the global store. An empty name returns every personal entry.
    ''' Otherwise folder names are compared after trimming both sides and, under Option Compare
    ''' Text, without regard to case.
    ''' </summary>
    Public Function GetFolderRegistryList(strFolderName As String) As List(Of RegisterEntry)


        If objGlobalDatabase.IsGlobalFolder(strFolderName) Then Return objGlobalDatabase.GetFolderRegistryList(strFolderName)

        Dim lstReturn As New List(Of RegisterEntry)
        ' Gather a list of the registry entries for the given folder
        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            For Each objItem In dicRegister

                If strFolderName = "" Then  ' Empty folder name means return all items
                    lstReturn.Add(objItem.Value)
                ElseIf objItem.Value.Folder.Trim = strFolderName.Trim Then
                    lstReturn.Add(objItem.Value)
                End If

            Next objItem

        End SyncLock

        Return lstReturn

    End Function
    ''' <summary>
    ''' An empty folder name counts every message and ignores blnUnreadOnly. With blnUnreadOnly,
    ''' Unread is converted with CBool. Global folders are not passed on to the global store here.
    ''' </summary>
    Public Function CountFolderEntries(strFolderName As String, Optional blnUnreadOnly As Boolean = False) As Integer

        ' Count the number of entries for the given folder

        Dim lstReturn As New List(Of RegisterEntry)

        Dim FolderCount As Integer = 0

        WaitForRegistryWrite()


        SyncLock objDatabaseLock

            For Each objItem In dicRegister

                If strFolderName = "" Then
                    FolderCount += 1
                ElseIf objItem.Value.Folder.Trim = strFolderName.Trim Then
                    If blnUnreadOnly Then
                        If CBool(objItem.Value.Unread) Then
                            FolderCount += 1
                        End If
                    Else
                        FolderCount += 1
                    End If
                End If

            Next objItem

        End SyncLock

        Return FolderCount

    End Function
    ''' <summary>
    ''' Looks up the CleanGroupName form of the address. Runs without objDatabaseLock.
    ''' </summary>
    Public Function IsGroupAddress(strGroupAddress As String) As Boolean

        If strGroupAddress Is Nothing Then Return False

        ' Determine if an address is a group address
        If dicGroupAddresses.ContainsKey(CleanGroupName(strGroupAddress)) Then
            Return True
        End If

        Return False

    End Function
    Public Sub GroupAddressAdd(strGroupAddress As String, strAddressList As String)

        strGroupAddress = CleanGroupName(strGroupAddress)

        ' Add to the group addresses list

        If dicGroupAddresses.ContainsKey(strGroupAddress) Then
            ' Only the in-memory table changes; an existing group's member list is replaced.
            dicGroupAddresses.Item(strGroupAddress) = strAddressList
        Else
            dicGroupAddresses.Add(strGroupAddress, strAddressList)
        End If

    End Sub
    ''' <summary>
    ''' Returns the stored space-separated member list, or the cleaned name itself when it is not a
    ''' group. Callers can therefore pass any address through it.
    ''' </summary>
    Public Function GetGroupAddresses(strGroupAddress As String) As String

        ' Expand the named group address
        strGroupAddress = CleanGroupName(strGroupAddress)

        If dicGroupAddresses.Count > 0 Then
            If dicGroupAddresses.ContainsKey(strGroupAddress) Then
                Return dicGroupAddresses.Item(strGroupAddress)
            End If
        End If

        Return strGroupAddress

    End Function
    ''' <summary>
    ''' Splits the member list on single spaces, which is how LoadGroupAddresses joins them. When no
    ''' groups are defined, the input is returned uncleaned as the only item.
    ''' </summary>
    Public Function GetGroupAddressesList(strGroupAddress As String) As List(Of String)

        ' Expand the named group address
        Dim lstReturn As New List(Of String)

        If dicGroupAddresses.Count > 0 Then
            strGroupAddress = CleanGroupName(strGroupAddress)
            If dicGroupAddresses.ContainsKey(strGroupAddress) Then
                Dim strList() As String = dicGroupAddresses.Item(strGroupAddress).Split(" ")
                For Each strItem As String In strList
                    lstReturn.Add(strItem)
                Next strItem
            Else
                lstReturn.Add(strGroupAddress)
            End If
        Else
            lstReturn.Add(strGroupAddress)
        End If

        Return lstReturn

    End Function
    ''' <summary>
    ''' Maps a contact's display name to its address and leaves anything else as passed.
    ''' </summary>
    Public Function GetContactAddress(strAddress As String) As String

        ' We search through the contacts table to see if we can find a name in the To address 
        Dim objContact As ContactEntry = Me.FindContact(strAddress)
        If objContact IsNot Nothing Then
            Return objContact.strContact
        Else
            Return strAddress
        End If

    End Function
    ''' <summary>
    ''' The personal MIME file is read first, named through CleanMID. A read error yields "" without
    ''' trying the global store. The global store is asked only when no personal file exists, and ""
    ''' is returned if neither has the message.
    ''' </summary>
    Public Function GetMime(strMessageId As String) As String


        GetMime = ""
        If IO.File.Exists(strMessagesDirectory + CleanMID(strMessageId) + ".mime") Then
            Try
                GetMime = IO.File.ReadAllText(strMessagesDirectory + CleanMID(strMessageId) + ".mime")
            Catch
                GetMime = ""
            End Try

        ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
            Return objGlobalDatabase.GetMime(strMessageId)
        End If


    End Function
    ''' <summary>
    ''' Counts every personal Outbox message, whatever the session type.
    ''' </summary>
    Public Function CheckPendingOutboundMessages() As Integer

        Return GetOutboxMessageIDList().Count

    End Function
    ''' <summary>
    ''' Walks the Outbox in send order, as given by GetOutboxMessageIDList. For a P2P session it
    ''' selects P2P messages whose first To address equals the remote callsign, ignoring case. For
    ''' other sessions it selects non-P2P messages that CheckSendMessage accepts. Messages that fail
    ''' to load are skipped.
    ''' </summary>
    Public Function GetPendingOutboundMessages(enmSessionType As SessionType, strRemoteCallsign As String, Optional strMessageServer As String = "") As List(Of String)

        ' Returns a list of pending messages for an outbound session
        Dim lstReturn As New List(Of String)
        Dim lstPending As SortedList(Of String, String) = GetOutboxMessageIDList()

        For Each strMessageId As String In lstPending.Values
            Dim objMessage As New Message
            If objMessage.GetMessage(strMessageId) Then
                If enmSessionType = SessionType.P2P Then
                    If objMessage.PeerToPeer = True And objMessage.ToAddresses.Item(0).ToUpper = strRemoteCallsign.ToUpper Then
                        lstReturn.Add(objMessage.MessageId)
                    End If
                Else
                    If objMessage.PeerToPeer = False Then
                        If CheckSendMessage(objMessage, enmSessionType, strMessageServer) Then
                            lstReturn.Add(objMessage.MessageId)
                        End If
                    End If
                End If
            End If
        Next strMessageId

        Return lstReturn

    End Function
    ''' <summary>
    ''' The routing flag must match the session type: R for RadioOnly, L for PostOffice and C (or no
    ''' flag) for every other type. The server check follows. Example: a C message with no message
    ''' server on a session with no server passes. The same message with server X fails when the
    ''' session passes server Y. An R message passes whatever the servers.
    ''' </summary>
    Private Function CheckSendMessage(objMessage As Message, enmSessionType As SessionType, Optional strMessageServer As String = "") As Boolean
        ' Find out if a message is to be sent during this connection.

        If enmSessionType = SessionType.P2P And objMessage.RoutingFlag <> "P" Then Return False

        ' If this is RadioOnly and this is not a limited RadioOnly session then return false
        If enmSessionType = SessionType.RadioOnly Then
            If objMessage.RoutingFlag <> "R" Then
                Return False
            End If
        ElseIf enmSessionType = SessionType.PostOffice Then
            If objMessage.RoutingFlag <> "L" Then
                Return False
            End If
        Else
            If objMessage.RoutingFlag <> "C" And objMessage.RoutingFlag <> "" Then Return False
        End If

        ' A message addressed to the CMS mail server goes in any session that names no server,
        ' unless the session is RadioOnly or PostOffice.
        If objMessage.MessageServer = strCMSMailServer And strMessageServer = "" And Not enmSessionType = SessionType.RadioOnly And Not enmSessionType = SessionType.PostOffice Then
            Return True
        ElseIf objMessage.MessageServer <> "" And Not objMessage.RoutingFlag = "R" And objMessage.MessageServer <> strMessageServer Then
            Return False
        ElseIf Not objMessage.RoutingFlag = "R" And objMessage.MessageServer <> strMessageServer Then
            Return False
        End If

        Return True

    End Function
    Public Function GetOutboxMessageIDList() As SortedList(Of String, String)

        Dim lstOutbox As New SortedList(Of String, String)

        ' Gather a list of the messages to send by the messages key in descending order of priority

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            For Each objItem In dicRegister
                If objItem.Value.Folder = "Outbox" Then
                    ' Sort the backbone server messages first
                    Dim intPrecedence As Integer = CInt(objItem.Value.Precedence)
                    ' Builds a sort key so that higher precedence numbers and smaller sizes go
                    ' first. Example: precedence 2 and size 3000 give 3 * 150000 + 3000 = 453000,
                    ' while precedence 5 and size 3000 give 3000, so the second is sent first. A
                    ' second message with the same value becomes 453001.
                    Dim intValue As Integer = (5 - intPrecedence) * 150000 + CInt(objItem.Value.CSize)
                    Dim intIndex As Integer = 0
                    Dim strSortKey As String
                    Do
                        ' Nine digits of zero padding make string order equal numeric order for
                        ' keys from 0 to 999999999. TryParseRegisterRecord keeps the value within
                        ' Integer range.
                        strSortKey = Format(intValue + intIndex, "000000000")
                        If lstOutbox.ContainsKey(strSortKey) = False Then Exit Do
                        intIndex += 1
                    Loop
                    lstOutbox.Add(strSortKey, objItem.Key)
                End If
            Next objItem

        End SyncLock


        Return lstOutbox

    End Function
    ''' <summary>
    ''' Selects P2P messages and messages with routing flag R or L that have an event recorded and
    ''' lack the uploaded-to-log bit. They must also be under 20 days old and under 100000 in stored
    ''' size. A time or size that fails to convert stops the scan, and the entries collected so far
    ''' are returned.
    ''' </summary>
    Public Function GetMessagesNeedingToBeLogged() As List(Of RegisterEntry)

        Dim lstMessages As New List(Of RegisterEntry)

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            Try

                For Each objItem In dicRegister
                    Dim objEntry As RegisterEntry = objItem.Value

                    If objEntry.PeerToPeer = "True" Or objEntry.RoutingFlag = "R" Or objEntry.RoutingFlag = "L" Then
                        If Not objEntry.EventAction = "" And (objEntry.Flags And RegisterEntry.reUploadedToLog) = 0 Then
                            Dim dblAgeDays As Double = (Date.UtcNow - CDate(objEntry.Time)).TotalDays
                            Dim intSize As Integer = Convert.ToInt32(objEntry.CSize)
                            If dblAgeDays < 20.0 And intSize < 100000 Then
                                lstMessages.Add(objEntry)
                            End If
                        End If
                    End If
                Next objItem

            Catch

                Exceptions("[GetMessagesNeedingToBeLogged] Exception: " + Err.Description, True)

            End Try

        End SyncLock

        Return lstMessages


    End Function
    ''' <summary>
    ''' Returns the stored time with "/" replaced by "-", or "" for an unknown MID.
    ''' PostMessageReadAcknowledgement puts this in the ACK body.
    ''' </summary>
    Public Function GetMessageTime(strMessageId As String) As String


        ' Get the time a message was received
        Dim objEntry As RegisterEntry = GetRegisterEntry(strMessageId)
        If Not objEntry.MessageId = "" Then
            Return objEntry.Time.Replace("/"c, "-"c)
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Returns the stored size text, or "" for an unknown MID.
    ''' </summary>
    Public Function GetMessageSize(strMessageId As String) As String

        ' Get the message's compressed sizze
        Dim objEntry As RegisterEntry = GetRegisterEntry(strMessageId)
        If Not objEntry.MessageId = "" Then
            Return objEntry.CSize
        End If

        Return ""

    End Function
    ''' <summary>
    ''' For a null, empty or unknown MID, returns a default entry whose MessageId is "". Callers
    ''' check that field instead of testing for Nothing.
    ''' </summary>
    Public Function GetRegisterEntry(strMessageId As String) As RegisterEntry

        Dim objReturn As RegisterEntry = Nothing

        If strMessageId Is Nothing Then
            objReturn.MessageId = ""
            Return objReturn
        End If

        If strMessageId = "" Then
            objReturn.MessageId = ""
            Return objReturn
        End If

        Me.WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                objReturn = dicRegister.Item(strMessageId)
            ElseIf objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objReturn = objGlobalDatabase.GetRegisterEntry(strMessageId)
            Else
                objReturn.MessageId = ""
            End If

        End SyncLock

        Return objReturn

    End Function
    ''' <summary>
    ''' Compares the stored folder untrimmed with =, so case is ignored but spaces count, unlike
    ''' GetFolderRegistryList. An empty MID gives False.
    ''' </summary>
    Public Function IsMIDInFolder(strMID As String, strFolder As String) As Boolean


        ' See if a message is in the registry
        If strMID = "" Then
            Return False
        End If

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMID) = False Then
                If objGlobalDatabase.IsGlobalMessage(strMID) Then
                    Return objGlobalDatabase.IsMIDInFolder(strMID, strFolder)
                Else
                    Return False
                End If
            Else
                Return dicRegister(strMID).Folder = strFolder
            End If

        End SyncLock

    End Function
    ''' <summary>
    ''' The dictionary lookup is case-sensitive. Keys loaded from Mids Seen.txt are upper case.
    ''' </summary>
    Public Function IsMidSeen(strMid As String) As Boolean


        SyncLock objDatabaseLock

            Return dicMidsSeen.ContainsKey(strMid)

        End SyncLock

    End Function
    ''' <summary>
    ''' The callsign is ignored; the result is True whenever a password is configured.
    ''' </summary>
    Public Function IsSecureLogin(strCallsign As String) As Boolean
        Return strMyPassword <> ""
    End Function
    ''' <summary>
    ''' Rebuilds the group table from Group Addresses.txt, one group per line in the form "NAME =
    ''' member; member". The first field becomes the upper-cased group name. Members that fail
    ''' validation are dropped, and lines with no members after the name are ignored.
    ''' </summary>
    Public Sub LoadGroupAddresses()

        ' Retrieve the list of user defined group addresses

        Dim strReader As StringReader
        Dim strRecord As String
        Dim strFields() As String

        dicGroupAddresses.Clear()

        If IO.File.Exists(strGroupAddressFilePath) Then
            Dim strText As String = IO.File.ReadAllText(strGroupAddressFilePath)
            strReader = New StringReader(strText)
            Do
                Try
                    strRecord = strReader.ReadLine
                Catch
                    Exit Do
                End Try
                If strRecord Is Nothing Then Exit Do

                ' Process the record
                ' Special characters to allow: "(", ")"
                strRecord = strRecord.Replace("=", " ") ' Make writing multiple lines easier
                ' "=" and ";" both become spaces, so "NET = A1; B2" and "NET A1 B2" give the same
                ' fields.
                strRecord = CleanSpaces(strRecord.Replace(";", " "), False)


                strFields = strRecord.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If strFields.Length > 1 Then
                    Dim strContact As String = ""

                    Dim strGroup As String = strFields(0).Trim.ToUpper ' Address to be defined
                    Try
                        For intIndex As Integer = 1 To strFields.Length - 1     ' Possible destination addresses:
                            Dim strAddress As String = strFields(intIndex).Trim
                            ' Members containing "@" are kept as written. Other members are
                            ' upper-cased and kept only if they are a valid callsign, a valid
                            ' tactical address of up to 24 characters, or a known contact or
                            ' group.
                            If strAddress.IndexOf("@") = -1 Then
                                strAddress = strAddress.ToUpper
                                If objSELSALORInterop.IsValidCallsign(strAddress) = False And Not objSELSALORInterop.IsValidTacticalAddress(strAddress, True, 24) And Not IsContactOrGroupAddress(strAddress) Then strAddress = ""
                            End If
                            If Not strAddress = "" Then
                                If strContact = "" Then
                                    strContact = strAddress
                                Else
                                    strContact = strContact + " " + strAddress
                                End If
                            End If
                        Next
                        ' A repeated group name makes Add throw. The empty Catch swallows it, so
                        ' the first definition wins. A group whose members all fail validation is
                        ' still added, with an empty list.
                        dicGroupAddresses.Add(strGroup, strContact)
                    Catch
                    End Try
                End If
            Loop

        End If

    End Sub
    ''' <summary>
    ''' Deletes messages from "Deleted Items" once they exceed the age limit from the INI file.
    ''' Candidates are collected first without objDatabaseLock, then removed one by one without
    ''' flushing. The register and destinations are each written once at the end.
    ''' </summary>
    Private Sub PurgeDeletedItemsTable()

        ' Purge the deleted items table of old entries

        ' Build a list of messages to be purged
        Dim lstPurges As New List(Of String)

        Try

            intDelMsgExpire = objINIFile.GetInteger("Properties", "DelMsgExpire", intDelMsgExpire)

            ' Collect a list of records to be deleted so that we will not hold a database lock too long
            Me.WaitForRegistryWrite()

            For Each objItem In dicRegister
                Try
                    Dim dblDays As Double = (Date.UtcNow - CDate(objItem.Value.Time)).TotalDays
                    ' CInt rounds to the nearest whole number, and a half rounds to even. With a
                    ' limit of 30 days, a message 30.6 days old rounds to 31 and is purged, while
                    ' 30.4 and 30.5 round to 30 and stay.
                    If CInt(dblDays) > intDelMsgExpire And objItem.Value.Folder = "Deleted Items" Then
                        lstPurges.Add(objItem.Value.MessageId)
                    End If
                Catch
                    Exceptions("[PurgeDeletedItemsTable DateParse] Exception: " + Err.Description + "  (" + objItem.Value.Time + ")  Msg ID: " + objItem.Value.MessageId, True)
                    ' A Deleted Items entry whose time cannot be parsed is purged as well,
                    ' whatever its folder.
                    lstPurges.Add(objItem.Value.MessageId)
                End Try
            Next objItem

            If lstPurges.Count > 0 Then
                For Each strMessageId As String In lstPurges
                    RemovePersonalMessage(strMessageId, False)
                Next strMessageId
                Me.WriteRegistry("PurgeDeletedItemsTable")
                Me.WriteDestinations()
            End If

        Catch
            Exceptions("[PurgeDeletedItemsTable] Exception: " + Err.Description, True)
        End Try

    End Sub
    ''' <summary>
    ''' Returns, in list order, the destinations of one message that have not been forwarded yet,
    ''' meaning ForwardedTo is empty.
    ''' </summary>
    Private Function PurgeDestinationSelection(strMessageId As String) As Queue(Of String)

        ' Purge the destination selection table of forwarded messages

        Dim lstRemaining As New Queue(Of String)

        ' Build a list of messages to be forwarded

        SyncLock objDatabaseLock

            ' Collect a list of records waiting to be forwarded
            For Each objDest In lstDestinations
                If objDest.MessageId = strMessageId And objDest.ForwardedTo = "" Then
                    lstRemaining.Enqueue(objDest.Destination)
                End If
            Next objDest

        End SyncLock

        Return lstRemaining

    End Function
    ''' <summary>
    ''' Rewrites Mids Seen.txt with only the entries newer than intMidExpirationDays. It then
    ''' rebuilds the dictionary from the text just written, so memory and file match and every key
    ''' becomes upper case.
    ''' </summary>
    Public Sub PurgeMidsSeenTable()


        SyncLock objDatabaseLock

            Dim sbTextFile As New Text.StringBuilder

            ' Purge the Mid Recently Seen file
            For Each strMid As String In dicMidsSeen.Keys
                Dim strTime As String = dicMidsSeen.Item(strMid)
                Dim dttTime As Date
                Try
                    dttTime = CDate(strTime)
                Catch
                    Exceptions("[PurgeMidsSeenTable 1] Bad date " + strTime, True)
                    ' A bad date is set to exactly the cutoff. The later strict > test uses a
                    ' slightly later now, so the entry is dropped.
                    dttTime = Date.UtcNow.AddDays(-intMidExpirationDays)
                End Try
                If dttTime > Date.UtcNow.AddDays(-intMidExpirationDays) Then
                    sbTextFile.Append(strMid + Chr(1) + FormatDate(dttTime) + vbCrLf)
                End If
            Next strMid

            Try
                File.WriteAllText(strDataDirectory + "Mids Seen.txt", sbTextFile.ToString)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.PurgeMidsSeenTable] " & ex.Message, True)
            End Try

            dicMidsSeen.Clear()

            ' Reload from disk
            Dim strRtfReader As New StringReader(sbTextFile.ToString)
            Do
                Dim strRecord As String = strRtfReader.ReadLine
                If strRecord Is Nothing Then Exit Do
                ' A blank line or a short record ends the reload. Return inside SyncLock still
                ' releases the lock.
                If strRecord = "" Then Return
                Dim strEntry() As String = strRecord.Split(Chr(1))
                If strEntry Is Nothing Then Exit Do
                If strEntry.Length < 2 Then Return
                Dim dttTime As Date
                Try
                    dttTime = CDate(strEntry(1).Trim)
                Catch
                    Exceptions("[PurgeMidsSeenTable 2] Bad date " + strEntry(1).Trim, True)
                    dttTime = Date.UtcNow.AddDays(-999)
                End Try
                If dttTime > Date.UtcNow.AddDays(-intMidExpirationDays) Then
                    If dicMidsSeen.ContainsKey(strEntry(0).Trim.ToUpper) = False Then
                        dicMidsSeen.Add(strEntry(0).Trim.ToUpper, strEntry(1).Trim)
                    End If
                End If
            Loop

        End SyncLock

    End Sub
    ''' <summary>
    ''' Reloads contacts from Contacts.txt, then adds every group name that is itself a valid
    ''' callsign or tactical address as a contact. Contacts that already exist keep their entries.
    ''' </summary>
    Public Sub RefreshContactsTableEntries()


        SyncLock objDatabaseLock

            dicContacts.Clear()
            If IO.File.Exists(strContactsFilePath) Then
                Dim strText As String = IO.File.ReadAllText(strContactsFilePath)
                Dim strReader As New StringReader(strText)
                Do
                    Dim strRecord As String = strReader.ReadLine()
                    If strRecord Is Nothing Then Exit Do
                    ' Reading stops at the first blank line, so records after one are not loaded.
                    If strRecord = "" Then Exit Do
                    Dim strFields() As String = strRecord.Split(Chr(1))
                    If strFields.Length >= 2 Then
                        Dim objContact As New ContactEntry
                        objContact.strContact = strFields(0)
                        Try
                            ' The date is tried with CDate first, then with ParseTortatraDate, and
                            ' falls back to now.
                            objContact.objDate = CDate(strFields(1))
                        Catch
                            Try
                                objContact.objDate = ParseTortatraDate(strFields(1), New Date(1990, 1, 1))
                            Catch ex As Exception
                                objContact.objDate = Date.UtcNow
                            End Try
                        End Try
                        ' Name and notes need four fields and the post office server needs five.
                        ' Records with only two or three fields take their name from the contact.
                        If strFields.Length >= 4 Then
                            objContact.strName = CleanGroupName(strFields(2))
                            objContact.strNotes = strFields(3)
                            If strFields.Length >= 5 Then
                                objContact.strPostOfficeServer = strFields(4)
                            End If
                        End If

                        If objContact.strName = "" Then
                            objContact.strName = objContact.strContact
                        End If

                        If Not objContact.strContact.Contains("@") Then
                            objContact.strContact = objContact.strContact.ToUpper()
                        End If

                        Try
                            ' A second record with the same upper-cased name makes Add throw. It
                            ' is ignored, so the first record wins.
                            dicContacts.Add(objContact.strName.ToUpper, objContact)
                        Catch
                        End Try

                    End If
                Loop

            End If

            ' Memory now matches Contacts.txt, so nothing is dirty before the group-name contacts
            ' below are added.
            blnContactsDirty = False

            ' Add group addresses to the contact entries

            ' Retrieve the list of user defined group addresses

            Dim strReader2 As StringReader
            Dim strRecord2 As String
            Dim strFields2() As String

            If IO.File.Exists(strGroupAddressFilePath) Then
                Dim strText2 As String = IO.File.ReadAllText(strGroupAddressFilePath)
                strReader2 = New StringReader(strText2)
                Do
                    Try
                        strRecord2 = strReader2.ReadLine
                    Catch
                        Exit Do
                    End Try
                    If strRecord2 Is Nothing Then Exit Do

                    ' Process the record
                    ' Special characters to allow: "(", ")"
                    strRecord2 = strRecord2.Replace("=", " ") ' Make writing multiple lines easier
                    strRecord2 = CleanSpaces(strRecord2.Replace(";", " "), False)


                    strFields2 = strRecord2.Split(" ".ToCharArray)
                    If strFields2.Length > 1 Then
                        Dim strGroup As String = strFields2(0).Trim.ToUpper ' Address to be defined
                        Try
                            ' The group name must itself look like a callsign or tactical address
                            ' to become a contact. A clash with an existing contact's name is
                            ' swallowed, so the existing contact stays. Added entries mark the
                            ' contacts dirty, so Close writes them into Contacts.txt as ordinary
                            ' contact records.
                            If objSELSALORInterop.IsValidCallsign(strGroup) Or objSELSALORInterop.IsValidTacticalAddress(strGroup, True, 24) Then
                                Dim objContact As New ContactEntry
                                objContact.strContact = strGroup
                                objContact.objDate = Date.UtcNow
                                objContact.strName = strGroup
                                objContact.strNotes = "Group address"

                                If Not objContact.strContact.Contains("@") Then
                                    objContact.strContact = objContact.strContact.ToUpper()
                                End If

                                dicContacts.Add(objContact.strName.ToUpper, objContact)
                                blnContactsDirty = True
                            End If
                        Catch
                        End Try

                    End If
                Loop

            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Loads the register and destinations into new containers and swaps them in only when both
    ''' loads complete. If reading either file throws, the existing tables stay in place and the
    ''' error is logged. Individual bad records are logged after the lock is released.
    ''' </summary>
    Private Sub RefreshMessageTableEntries()


        Dim lstRejectedRecords As New List(Of String)
        Dim strLoadError As String = ""

        Me.WaitForRegistryWrite()

        SyncLock objDatabaseLock

            Try

                Dim dicLoadedRegister As New Dictionary(Of String, RegisterEntry)
                Dim lstLoadedDestinations As New List(Of DestinationEntry)

                Me.LoadRegisterRecords(strRegisterFilePath, dicLoadedRegister, lstRejectedRecords)
                Me.LoadDestinationRecords(strDestinationsFilePath, lstLoadedDestinations, lstRejectedRecords)

                dicRegister = dicLoadedRegister
                lstDestinations = lstLoadedDestinations

                Me.blnNeedRegistryWrite = False
                Me.dttNextFlush = Date.MaxValue

            Catch ex As Exception

                strLoadError = ex.Message

            End Try

        End SyncLock

        For Each strRejection As String In lstRejectedRecords
            Exceptions("[ExpressDatabase.RefreshMessageTableEntries] " + strRejection, True)
        Next strRejection

        If strLoadError <> "" Then
            Exceptions("[ExpressDatabase.RefreshMessageTableEntries] The existing message tables were retained because the files could not be loaded: " + strLoadError, True)
        End If

    End Sub
    ''' <summary>
    ''' Line numbers in the log messages count every line, blank ones included. For a duplicated MID
    ''' the first record is kept. Records that loaded with corrections are reported as well.
    ''' </summary>
    Private Sub LoadRegisterRecords(strFilePath As String, dicLoadedRegister As Dictionary(Of String, RegisterEntry), lstRejectedRecords As List(Of String))

        If IO.File.Exists(strFilePath) = False Then Return

        Using strmRegistry As New StreamReader(strFilePath)
            Dim intLineNumber As Integer = 0
            Do
                Dim strRecord As String = strmRegistry.ReadLine()
                If strRecord Is Nothing Then Exit Do
                intLineNumber += 1
                Dim stcRegisterEntry As RegisterEntry
                Dim strRejectionReason As String = ""
                Dim strWarning As String = ""

                If Me.TryParseRegisterRecord(strRecord, stcRegisterEntry, strRejectionReason, strWarning) Then
                    If dicLoadedRegister.ContainsKey(stcRegisterEntry.MessageId) Then
                        lstRejectedRecords.Add("Rejected Registry.txt record " + intLineNumber.ToString + " (MID " + stcRegisterEntry.MessageId + "): duplicate message ID.")
                    Else
                        dicLoadedRegister.Add(stcRegisterEntry.MessageId, stcRegisterEntry)
                        If strWarning <> "" Then
                            lstRejectedRecords.Add("Corrected Registry.txt record " + intLineNumber.ToString + " (MID " + stcRegisterEntry.MessageId + "): " + strWarning)
                        End If
                    End If
                Else
                    lstRejectedRecords.Add("Rejected Registry.txt record " + intLineNumber.ToString + ": " + strRejectionReason)
                End If
            Loop
        End Using

    End Sub
    ''' <summary>
    ''' Rejects a record that is blank, has fewer than 17 fields, or has a bad MID, time,
    ''' precedence, size, unread option or P2P option. Field 17 (flags) and fields 18 to 20 (event)
    ''' are optional, and so is field 21 (location), which is read only when the event fields are
    ''' present. Bad optional values are reset and described in strWarning, and the record is kept.
    ''' </summary>
    Private Function TryParseRegisterRecord(strLine As String, ByRef stcRegisterEntry As RegisterEntry, ByRef strReason As String, ByRef strWarning As String) As Boolean

        Dim strFields() As String

        If String.IsNullOrEmpty(strLine) Then
            strReason = "blank record."
            Return False
        End If

        strFields = strLine.Split(Chr(1))
        If strFields.Length < 17 Then
            strReason = "fewer than 17 fields."
            Return False
        End If

        If IsValidMessageId(strFields(0)) = False Then
            strReason = "invalid message ID."
            Return False
        End If

        Dim dttTime As Date
        If Date.TryParse(strFields(1), dttTime) = False Then
            strReason = "invalid message time."
            Return False
        End If

        Dim intPrecedence As Integer
        If Integer.TryParse(strFields(4), intPrecedence) = False Then
            strReason = "invalid message precedence."
            Return False
        End If

        Dim intCompressedSize As Integer
        If Integer.TryParse(strFields(6), intCompressedSize) = False Then
            strReason = "invalid compressed size."
            Return False
        End If

        ' GetOutboxMessageIDList calculates the complete outbox priority from precedence + compressed size 
        Dim lngPriority As Long = (5 - intPrecedence) * 150000L + intCompressedSize
        ' Checked in Long arithmetic so the later Integer key calculation cannot overflow.
        ' Example: precedence 4 and size 2147483647 give 150000 + 2147483647, which exceeds
        ' Integer.MaxValue, so the record is rejected.
        If lngPriority < Integer.MinValue OrElse lngPriority > Integer.MaxValue Then
            strReason = "message precedence and size would overflow the outbox priority."
            Return False
        End If

        ' Defaults for fields that short records lack. EventTime Nothing is the zero Date.
        stcRegisterEntry.EventAction = ""
        stcRegisterEntry.EventTime = Nothing
        stcRegisterEntry.Frequency = 0
        stcRegisterEntry.DownloadServer = ""
        stcRegisterEntry.ToDisplay = ""

        stcRegisterEntry.MessageId = strFields(0)
        stcRegisterEntry.Time = strFields(1)
        stcRegisterEntry.Sender = strFields(2)
        stcRegisterEntry.Source = strFields(3)
        stcRegisterEntry.Precedence = strFields(4)
        ' Fills the seven option flags from the "|"-separated field 5.
        DecodeMessageOptions(strFields(5),
                             stcRegisterEntry.Attachment,
                             stcRegisterEntry.Unread,
                             stcRegisterEntry.Replied,
                             stcRegisterEntry.Forwarded,
                             stcRegisterEntry.AttachmentsOpened,
                             stcRegisterEntry.SendPending,
                             stcRegisterEntry.Acknowledged)
        ' Unread is the only option checked here, because MessageUnread and CountFolderEntries
        ' convert it with CBool. The other options are compared with = "True".
        If Me.CanConvertStoredBoolean(stcRegisterEntry.Unread) = False Then
            strReason = "invalid unread option."
            Return False
        End If

        stcRegisterEntry.CSize = strFields(6)
        stcRegisterEntry.Subject = strFields(7)
        stcRegisterEntry.Folder = strFields(8)
        stcRegisterEntry.PeerToPeer = "False"
        stcRegisterEntry.MessageServer = ""
        stcRegisterEntry.Location = ""

        stcRegisterEntry.SOLRITRAOriginator = strFields(9)
        stcRegisterEntry.SOLRITRADestination = strFields(10)
        stcRegisterEntry.SOLRITRAPath = strFields(11)
        stcRegisterEntry.RoutingFlag = strFields(12)
        stcRegisterEntry.PeerToPeer = strFields(13)
        stcRegisterEntry.MessageServer = strFields(14)
        stcRegisterEntry.DownloadServer = strFields(15)
        stcRegisterEntry.ToDisplay = strFields(16)

        ' An empty P2P value is allowed. GetPeerToPeer reads it as False.
        If Me.CanConvertStoredBoolean(stcRegisterEntry.PeerToPeer, True) = False Then
            strReason = "invalid peer-to-peer option."
            Return False
        End If

        ' Flags and event fields were added progressively over time, so older records can legitimately omit some
        ' optional fields. Once an optional value is present, it must be usable.
        If strFields.Count >= 18 Then
            ' Flags that do not parse are reset to 0, which clears both the sent-ACK and the
            ' uploaded-to-log bits.
            If Not Integer.TryParse(strFields(17), stcRegisterEntry.Flags) Then
                stcRegisterEntry.Flags = 0
                strWarning = "invalid optional flags were reset to zero."
            End If
        End If

        If strFields.Count >= 21 Then
            Dim dttEventTime As Date
            Dim intFrequency As Integer
            ' The event time must be exactly 14 digits, yyyyMMddHHmmss. If either it or the
            ' frequency fails to parse, all three event fields are reset and EventTime becomes
            ' now.
            If Date.TryParseExact(strFields(19), "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None, dttEventTime) AndAlso
               Integer.TryParse(strFields(20), intFrequency) Then
                stcRegisterEntry.EventAction = strFields(18)
                stcRegisterEntry.EventTime = dttEventTime
                stcRegisterEntry.Frequency = intFrequency
            Else
                stcRegisterEntry.EventAction = ""
                stcRegisterEntry.EventTime = Date.UtcNow
                stcRegisterEntry.Frequency = 0
                If strWarning <> "" Then
                    strWarning += " "
                End If
                strWarning += "invalid optional event fields were reset."
            End If

            ' Location is read only when a 22nd field exists.
            If strFields.Count >= 22 Then
                stcRegisterEntry.Location = strFields(21)
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Adds every parsable line of Destinations.txt to the new list and records a reason for each
    ''' rejected line, with its line number.
    ''' </summary>
    Private Sub LoadDestinationRecords(strFilePath As String, lstLoadedDestinations As List(Of DestinationEntry), lstRejectedRecords As List(Of String))

        If IO.File.Exists(strFilePath) = False Then Return

        Using strmDestinations As New StreamReader(strFilePath)
            Dim intLineNumber As Integer = 0
            Do
                Dim strRecord As String = strmDestinations.ReadLine()
                If strRecord Is Nothing Then Exit Do
                intLineNumber += 1
                Dim stcDestinationEntry As DestinationEntry
                Dim strRejectionReason As String = ""

                If Me.TryParseDestinationRecord(strRecord, stcDestinationEntry, strRejectionReason) Then
                    lstLoadedDestinations.Add(stcDestinationEntry)
                Else
                    lstRejectedRecords.Add("Rejected Destinations.txt record " + intLineNumber.ToString + ": " + strRejectionReason)
                End If
            Loop
        End Using

    End Sub
    ''' <summary>
    ''' Only the MID and the integer priority are validated. Destination and ForwardedTo are taken
    ''' as they are, so an empty ForwardedTo means not yet forwarded.
    ''' </summary>
    Private Function TryParseDestinationRecord(strLine As String, ByRef stcDestinationEntry As DestinationEntry, ByRef strReason As String) As Boolean

        Dim strFields() As String

        If String.IsNullOrEmpty(strLine) Then
            strReason = "blank record."
            Return False
        End If

        strFields = strLine.Split(Chr(1))
        If strFields.Length < 4 Then
            strReason = "fewer than 4 fields."
            Return False
        End If

        If IsValidMessageId(strFields(0)) = False Then
            strReason = "invalid message ID."
            Return False
        End If

        Dim intPriority As Integer
        If Integer.TryParse(strFields(1), intPriority) = False Then
            strReason = "invalid priority."
            Return False
        End If

        stcDestinationEntry.MessageId = strFields(0)
        stcDestinationEntry.Priority = strFields(1)
        stcDestinationEntry.Destination = strFields(2)
        stcDestinationEntry.ForwardedTo = strFields(3)

        Return True

    End Function
    ''' <summary>
    ''' CBool on a string accepts "True" or "False" in any case, and numeric text such as "0"
    ''' (False) or "1" (True). An empty string fails unless blnAllowEmpty is set.
    ''' </summary>
    Private Function CanConvertStoredBoolean(strValue As String, Optional blnAllowEmpty As Boolean = False) As Boolean

        If blnAllowEmpty AndAlso strValue = "" Then
            Return True
        End If

        Try
            Dim blnCheck As Boolean = CBool(strValue)
            Return True
        Catch ex As FormatException
            Return False
        Catch ex As InvalidCastException
            Return False
        Catch ex As OverflowException
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Public form of EncodeMessageOptions taking a whole register entry.
    ''' </summary>
    Public Function EncodeRegisterOptions(objReg As RegisterEntry) As String

        Return Me.EncodeMessageOptions(objReg.Attachment, objReg.Unread, objReg.Replied,
                                       objReg.Forwarded, objReg.AttachmentsOpened, objReg.SendPending,
                                       objReg.Acknowledged)

    End Function
    Private Function EncodeMessageOptions(strAttachments As String, strUnread As String, strReplied As String,
                                          strForwarded As String, strAttachmentsOpened As String,
                                          strSendPending As String, strAcknowledged As String) As String

        ' Joins the seven options with "|" in the order DecodeMessageOptions reads them. Example:
        ' "True|False|False|False|False|True|False".
        Return strAttachments + "|" + strUnread + "|" + strReplied + "|" + strForwarded + "|" + strAttachmentsOpened + "|" + strSendPending + "|" + strAcknowledged

    End Function
    Private Sub DecodeMessageOptions(strOptions As String, ByRef strAttachments As String, ByRef strUnread As String, ByRef strReplied As String,
                                     ByRef strForwarded As String, ByRef strAttachmentsOpened As String,
                                     ByRef strSendPending As String, ByRef strAcknowledged As String)

        ' Added to legacy database to save additional record options
        ' This uses | as a separator
        ' Attachments: one letter (A) indicates no attachments.
        ' Unread:      "True" or "False". Initial value is "False" for older records
        Dim strFields() As String
        ' Missing trailing options default to "False", so older records with fewer parts still
        ' load. Example: "True|True" gives attachment "True", unread "True", and "False" for the
        ' other five.
        strFields = strOptions.Split("|")
        strAttachments = strFields(0)
        If strFields.Count > 1 Then
            strUnread = strFields(1)
        Else
            strUnread = "False"
        End If
        If strFields.Count > 2 Then
            strReplied = strFields(2)
        Else
            strReplied = "False"
        End If
        If strFields.Count > 3 Then
            strForwarded = strFields(3)
        Else
            strForwarded = "False"
        End If
        If strFields.Count > 4 Then
            strAttachmentsOpened = strFields(4)
        Else
            strAttachmentsOpened = "False"
        End If
        If strFields.Count > 5 Then
            strSendPending = strFields(5)
        Else
            strSendPending = "False"
        End If
        If strFields.Count > 6 Then
            strAcknowledged = strFields(6)
        Else
            strAcknowledged = "False"
        End If

    End Sub
    ''' <summary>
    ''' Loads Mids Seen.txt, skipping short, unnamed, unparsable and expired lines, and upper-cases
    ''' the keys. If the file is missing, the dictionary is left as it was.
    ''' </summary>
    Private Sub RefreshMidsSeenEntries()

        SyncLock objDatabaseLock

            If IO.File.Exists(strDataDirectory + "Mids Seen.txt") = False Then Return

            Dim strText As String = IO.File.ReadAllText(strDataDirectory + "Mids Seen.txt")
            Dim strReader As New StringReader(strText)

            dicMidsSeen.Clear()
            Do
                Dim strRecord As String = strReader.ReadLine
                If strRecord Is Nothing Then
                    Exit Do
                End If
                Dim strEntry() As String = strRecord.Split(Chr(1))
                If strEntry Is Nothing Then Continue Do
                If strEntry.Length < 2 Then Continue Do
                Dim strMessageId As String = strEntry(0).Trim.ToUpper

                If strMessageId <> "" Then
                    Dim dttTime As Date
                    Try
                        dttTime = CDate(strEntry(1).Trim)
                    Catch
                        Continue Do
                    End Try
                    If dttTime > Date.UtcNow.AddDays(-intMidExpirationDays) Then
                        If dicMidsSeen.ContainsKey(strMessageId) = False Then
                            dicMidsSeen.Add(strMessageId, strEntry(1).Trim)
                        End If
                    End If
                End If
            Loop

        End SyncLock

    End Sub
    ''' <summary>
    ''' The key is the upper-cased display name, the same one AddContact uses. An unknown name does
    ''' nothing.
    ''' </summary>
    Public Sub RemoveContact(strName As String)

        SyncLock objDatabaseLock

            If dicContacts.ContainsKey(strName.ToUpper) Then
                dicContacts.Remove(strName.ToUpper)
                blnContactsDirty = True
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Moves every message of the folder to "Deleted Items" and clears its send-pending flag, both
    ''' without a per-message flush. The register is written once at the end.
    ''' </summary>
    Public Sub RemoveFolderEntries(strFolderName As String)

        Dim lstMessageIDs As New List(Of String)

        Me.WaitForRegistryWrite()

        SyncLock objDatabaseLock

            For Each objItem In dicRegister
                If objItem.Value.Folder = strFolderName Then
                    lstMessageIDs.Add(objItem.Value.MessageId)
                End If
            Next objItem

        End SyncLock

        ' Don't actually delete the entries as this is too easy to do accidentally
        For Each strMessageId As String In lstMessageIDs
            ChangeFolder(strMessageId, "Deleted Items", False)
            SetMessageSendPending(strMessageId, False, False)
        Next strMessageId

        Me.WriteRegistry("RemoveFolderEntries")

    End Sub
    ''' <summary>
    ''' Removes a message from the personal database (if it is there).
    ''' If it is not in the personal database, the request is forwarded to the global database.
    ''' </summary>
    ''' <param name="strMessageId">The message identifier (MID)</param>
    ''' <param name="blnFlushRegistry">If True, the method does not return until the registry is safely on disk.</param>
    Public Sub RemoveMessage(strMessageId As String, Optional blnFlushRegistry As Boolean = False)

        ' Global messages are removed by the global store; all others go through
        ' RemovePersonalMessage.
        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
            objGlobalDatabase.RemoveMessage(strMessageId, blnFlushRegistry)
        Else
            Me.RemovePersonalMessage(strMessageId, blnFlushRegistry)
        End If

    End Sub
    Public Sub RemovePersonalMessage(strMessageId As String, Optional blnFlushRegistry As Boolean = True)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        ' Waits for a running flush only when this call will flush itself.
        If blnFlushRegistry AndAlso Not Threading.Monitor.IsEntered(objDatabaseLock) Then Me.WaitForRegistryWrite()

        SyncLock objDatabaseLock

            ' Remove the entry from the message register
            dicRegister.Remove(strMessageId)
            ' Removing an unknown MID does nothing, but a flush is still scheduled.
            blnNeedRegistryWrite = True
            ScheduleWriteRegistry()

            ' With blnFlushRegistry True, Registry.txt is rewritten before the destinations and
            ' MIME file are touched.
            If blnFlushRegistry Then Me.WriteRegistryNoLock("RemoveMessage")

            ' Remove the entry from the destinations 
            Dim lstNewDestinations As New List(Of DestinationEntry)

            ' Rebuilds the list without any entry for this MID. Destinations.txt is rewritten from
            ' it only when flushing; otherwise the file keeps the old lines until the next
            ' WriteDestinations.
            For Each objDest In lstDestinations
                If objDest.MessageId <> strMessageId Then
                    lstNewDestinations.Add(objDest)
                End If
            Next objDest

            lstDestinations = lstNewDestinations
            lstNewDestinations = Nothing
            If blnFlushRegistry Then Me.WriteDestinations()

            ' Delete the message if it is present in the msibox

            Dim strMimeFile As String = Globals.strMessagesDirectory + CleanMID(strMessageId) + ".mime"
            ' Only the copy in Messages is deleted. The MessagesBackup copy stays, which
            ' RestoreMessages can copy back.
            If File.Exists(strMimeFile) Then
                Try
                    File.Delete(strMimeFile)
                Catch

                End Try
            End If

        End SyncLock

    End Sub
    ''' <summary>
    ''' Writes each contact as five Chr(1)-separated fields in the order RefreshContactsTableEntries
    ''' reads them: address, date, name, notes, post office server. The dirty flag is cleared even
    ''' when the write failed and was logged.
    ''' </summary>
    Public Sub SaveContacts()


        SyncLock objDatabaseLock

            Dim strBuilder As New Text.StringBuilder()

            For Each objItem In dicContacts
                Dim objContact As ContactEntry = objItem.Value
                strBuilder.Append(objContact.strContact + Chr(1) + FormatDate(objContact.objDate) + Chr(1) + objContact.strName + Chr(1) + objContact.strNotes + Chr(1) + objContact.strPostOfficeServer + vbCrLf)
            Next objItem

            Try
                File.WriteAllText(strContactsFilePath, strBuilder.ToString())
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SaveContacts] " & ex.Message, True)
            End Try
            blnContactsDirty = False

        End SyncLock

    End Sub
    Private Sub SOLRITRAChannelsUpdateVHF(objMessage As Message)

        Dim strJson As String
        Dim intJsonIndex As Integer

        ' The JSON is taken from the first {"Channels" in the body to the end of the body. Any
        ' text before it is ignored.
        intJsonIndex = objMessage.Body.IndexOf("{""Channels""")
        If intJsonIndex < 0 Then
            EventsLog("Unable to extract VHF channel update from message " & objMessage.MessageId, True)
            Return
        End If
        strJson = objMessage.Body.Substring(intJsonIndex)

        Dim lstGatewayChannelsVHF As List(Of TortatraServiceClasses.GatewayChannelReportRecord) = objSELSALORInterop.DecodeChannelReport(strJson)
        ' An empty channel list leaves the existing VHF channels file unchanged.
        If lstGatewayChannelsVHF.Count = 0 Then
            EventsLog("No VHF channels found in update message " & objMessage.MessageId, True)
            Return
        End If

        Dim strRawChannels As New Text.StringBuilder()

        Try

            For Each Rec In lstGatewayChannelsVHF
                ' Builds one pipe-separated line per channel: callsign, grid square, frequency,
                ' baud from ModeToBaud, mode name and service code.
                strRawChannels.Append(Rec.Callsign + "|")
                strRawChannels.Append(Rec.Gridsquare + "|")      ' Generally will be empty
                strRawChannels.Append(CStr(Rec.Frequency) + "|")
                strRawChannels.Append(CStr(objSELSALORInterop.ModeToBaud(Rec.Mode)) + "|")
                strRawChannels.Append(Rec.Mode.ToString + "|")
                strRawChannels.Append(Rec.ServiceCode + vbCrLf)

            Next Rec

        Catch ex As Exception
            Exceptions("The downloaded SOLRITRA VHF channels file is not valid: " & ex.Message, True)
            Return
        End Try

        ' Validate the channels

        Dim strCleanChannels As String = ""
        Dim strCleanError As String
        Dim intChannelsRetained As Integer
        Dim intChannelsDiscarded As Integer

        ' Validation of the whole text must succeed or nothing is written. Unusable records are
        ' dropped and counted.
        strCleanError = CleanVHFChannelsFile(strRawChannels.ToString(), strCleanChannels, intChannelsRetained, intChannelsDiscarded)
        If strCleanError <> "" Then
            Exceptions("The downloaded SOLRITRA VHF channels file is not valid: " & strCleanError, True)
            Return
        End If
        If intChannelsDiscarded > 0 Then
            EventsLog("Removed " & intChannelsDiscarded.ToString & " unusable SOLRITRA VHF channel records; retained " & intChannelsRetained.ToString & ".", True)
        End If

        Try
            ' Replaces the whole VHF channels file with the cleaned text.
            My.Computer.FileSystem.WriteAllText(strDataDirectory + "SOLRITRA VHF Channels.dat", strCleanChannels, False)
            EventsLog("Received and processed SOLRITRA VHF Channels update message " + objMessage.MessageId, True)
            Main.UpdateMainStatusBar(Nothing, "*** Received and processed SOLRITRA VHF Channels update message ***", False)
        Catch
            MsgBox("Unable to create SOLRITRA VHF Channels.dat: " + Err.Description)
        End Try

    End Sub
    ''' <summary>
    ''' Handles an HF channel list delivered as JSON, building lines of callsign, grid, frequency,
    ''' mode, hours and service code. The result is cleaned and replaces SOLRITRA Channels.dat.
    ''' </summary>
    Private Sub SOLRITRAChannelsUpdateHF(objMessage As Message)

        Dim strJson As String
        Dim intJsonIndex As Integer

        intJsonIndex = objMessage.Body.IndexOf("{""Channels""")
        If intJsonIndex < 0 Then
            EventsLog("Unable to extract HF channel update from message " & objMessage.MessageId, True)
            Return
        End If
        strJson = objMessage.Body.Substring(intJsonIndex)

        Dim lstGatewayChannelsHF As List(Of TortatraServiceClasses.GatewayChannelReportRecord) = objSELSALORInterop.DecodeChannelReport(strJson)
        If lstGatewayChannelsHF.Count = 0 Then
            EventsLog("No HF channels found in update message " & objMessage.MessageId, True)
            Return
        End If

        Dim strRawChannels As New Text.StringBuilder()

        Try

            For Each Rec In lstGatewayChannelsHF
                strRawChannels.Append(Rec.Callsign + "|")
                strRawChannels.Append(Rec.Gridsquare + "|")
                strRawChannels.Append(CStr(Rec.Frequency) + "|")
                strRawChannels.Append(CStr(Rec.Mode) + "|")
                ' Spaces are removed from the hours text before it is written into the
                ' pipe-separated line.
                strRawChannels.Append(Rec.Hours.Replace(" ", "") + "|")
                strRawChannels.Append(Rec.ServiceCode + vbCrLf)

            Next Rec

        Catch ex As Exception
            Exceptions("The downloaded SOLRITRA HF channels file is not valid: " & ex.Message, True)
            Return
        End Try

        ' Validate the channels

        Dim strCleanChannels As String = ""
        Dim strCleanError As String
        Dim intChannelsRetained As Integer
        Dim intChannelsDiscarded As Integer

        strCleanError = CleanChannelsFile(strRawChannels.ToString(), strCleanChannels, intChannelsRetained, intChannelsDiscarded)
        If strCleanError <> "" Then
            Exceptions("The downloaded SOLRITRA HF channels file is not valid: " & strCleanError, True)
            Return
        End If
        If intChannelsDiscarded > 0 Then
            EventsLog("Removed " & intChannelsDiscarded.ToString & " unusable SOLRITRA HF channel records; retained " & intChannelsRetained.ToString & ".", True)
        End If

        Try
            My.Computer.FileSystem.WriteAllText(strDataDirectory + "SOLRITRA Channels.dat", strCleanChannels, False)
            ' Runs only after the HF file has been written successfully.
            ForcePropagationUpdate()
            EventsLog("Received and processed SOLRITRA HF Channels update message " + objMessage.MessageId, True)
            Main.UpdateMainStatusBar(Nothing, "*** Received and processed SOLRITRA HF Channels update message ***", False)
        Catch
            MsgBox("Unable to create SOLRITRA Channels.dat: " + Err.Description)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the first attachment, which must exist. The file names "VHF Channels.dat" and "VHF
    ''' Selected Channels.dat" (any case, because of Option Compare Text) replace the VHF list; any
    ''' other name replaces the HF list.
    ''' </summary>
    Private Sub SOLRITRAChannelsUpdate(objMessage As Message)

        Dim objAttachment As Attachment = objMessage.Attachments(0)
        Dim strChannels As String = ""
        Dim strError As String = GetChannelAttachmentText(objAttachment.Image, strChannels)
        If strError <> "" Then
            Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " & strError, True)
            Return
        End If

        ' Replace the HF or VHF channels from the attachment
        Dim strCleanChannels As String = ""
        Dim intChannelsRetained As Integer
        Dim intChannelsDiscarded As Integer

        If objAttachment.FileName = "VHF Channels.dat" Or objAttachment.FileName = "VHF Selected Channels.dat" Then
            strError = CleanVHFChannelsFile(strChannels, strCleanChannels, intChannelsRetained, intChannelsDiscarded)
            If strError <> "" Then
                Exceptions("The received SOLRITRA VHF channels file is not valid: " & strError, True)
                Return
            End If
            If intChannelsDiscarded > 0 Then
                EventsLog("Removed " & intChannelsDiscarded.ToString & " unusable SOLRITRA VHF channel records; retained " & intChannelsRetained.ToString & ".", True)
            End If
            Try
                My.Computer.FileSystem.WriteAllText(strDataDirectory + "SOLRITRA VHF Channels.dat", strCleanChannels, False)
                EventsLog("Received and processed SOLRITRA VHF Channels update message", True)
                Main.UpdateMainStatusBar(Nothing, "*** Received and processed SOLRITRA VHF Channels update message ***", False)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " + ex.Message, True)
            End Try
        Else
            strError = CleanChannelsFile(strChannels, strCleanChannels, intChannelsRetained, intChannelsDiscarded)
            If strError <> "" Then
                Exceptions("The received SOLRITRA HF channels file is not valid: " & strError, True)
                Return
            End If
            If intChannelsDiscarded > 0 Then
                EventsLog("Removed " & intChannelsDiscarded.ToString & " unusable SOLRITRA HF channel records; retained " & intChannelsRetained.ToString & ".", True)
            End If
            Try
                My.Computer.FileSystem.WriteAllText(strDataDirectory + "SOLRITRA Channels.dat", strCleanChannels, False)
                EventsLog("Received and processed SOLRITRA HF Channels update message", True)
                Main.UpdateMainStatusBar(Nothing, "*** Received and processed SOLRITRA HF Channels update message ***", False)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " + ex.Message, True)
            End Try
            ' Here ForcePropagationUpdate runs after any HF write attempt, including one that
            ' failed and was logged.
            ForcePropagationUpdate()
        End If

    End Sub
    ''' <summary>
    ''' Decodes the attachment bytes as UTF-8 after skipping a leading UTF-8 byte-order mark (EF BB
    ''' BF). Returns an error text for a null or empty attachment, and "" on success.
    ''' </summary>
    Private Function GetChannelAttachmentText(bytChannels() As Byte, ByRef strChannels As String) As String

        Dim intTextStart As Integer

        strChannels = ""

        If bytChannels Is Nothing OrElse bytChannels.Length = 0 Then Return "The received channels attachment is empty."

        intTextStart = 0
        If bytChannels.Length >= 3 AndAlso bytChannels(0) = &HEF AndAlso bytChannels(1) = &HBB AndAlso bytChannels(2) = &HBF Then
            intTextStart = 3
        End If
        strChannels = System.Text.Encoding.UTF8.GetString(bytChannels, intTextStart, bytChannels.Length - intTextStart)

        Return ""

    End Function
    Private Sub SOLRITRAJsonChannelsUpdate(objMessage As Message)

        ' Channel attachments are handled the same way whatever their format, so this just passes
        ' the message to SOLRITRAChannelsUpdate.
        SOLRITRAChannelsUpdate(objMessage)

    End Sub
    ''' <summary>
    ''' Checks only the personal register and takes no lock.
    ''' </summary>
    Public Function MessageInRegister(strMessageId As String) As Boolean

        Return dicRegister.ContainsKey(strMessageId)

    End Function
    ''' <summary>
    ''' Stores a message in a folder. Global folders go to the global store. Otherwise the MIME is
    ''' encoded, system messages that are consumed are stopped, and the MIME is written to Messages
    ''' and MessagesBackup. A register entry is added for a new MID and one destination per To and
    ''' Cc address is appended. The MID is then recorded as seen, automatic actions run, and Inbox
    ''' or Outbox listeners are notified.
    ''' </summary>
    Public Sub SaveMessage(objMessage As Message, strFolder As String,
                           Optional blnEncodeMIME As Boolean = True,
                           Optional blnIncomingMessage As Boolean = False,
                           Optional blnArchiveImport As Boolean = False)

        If objMessage Is Nothing OrElse objMessage.MessageId Is Nothing OrElse objMessage.MessageId = "" Then
            Exceptions("[SaveMessage] Message ID is empty. Subject: " & objMessage.Subject & " Sender: " & objMessage.Sender & " Download server: " & objMessage.DownloadServer, True)
            Return

        End If

        ' Precedence is derived from the subject again on every save and overrides any earlier
        ' value.
        objMessage.Precedence = objMessage.ParseMessagePrecedence(objMessage.Subject)

        ' Global folders are passed to the global store before anything is written locally. The
        ' incoming and archive-import flags are not passed on.
        If objGlobalDatabase.IsGlobalFolder(strFolder) Then
            objGlobalDatabase.SaveMessage(objMessage, strFolder, blnEncodeMIME)
            Return
        End If

        Try
            ' Create the MIME 

            If blnEncodeMIME Then
                ' When asked, the MIME is rebuilt from the message fields and assembled. A failure
                ' stops the save before any file or register change.
                Try
                    If Not objMessage.EncodeMime() Then
                        Exceptions("[ExpressDatabase.SaveMessage] Unable to encode MIME. Message not saved: " + objMessage.MessageId, True)
                        Return
                    Else
                        objMessage.B2AssembleMessage()
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SaveMessage] MIME encoding exception. Message not saved: " + objMessage.MessageId & " " & ex.ToString, True)
                    Return
                End Try
            End If

            ' A system message that changed stored state, such as channel lists or the query
            ' catalog, stops here with no file, register entry or seen MID. Archive imports are
            ' always stored. If the consuming step throws, the catch below logs it and the message
            ' is stored like any other.
            If Not blnArchiveImport AndAlso ProcessConsumedSystemMessage(objMessage) Then Return
        Catch

            Exceptions("[SaveMessage] " + Err.Description, True)
        End Try

        ' Create a register entry
        ' A caller already holding objDatabaseLock would keep the flush thread from finishing, so
        ' it does not wait here.
        If Not Threading.Monitor.IsEntered(objDatabaseLock) Then Me.WaitForRegistryWrite()

        ' New entries start with no event and an EventTime of now.
        Dim objReg As New RegisterEntry
        objReg.EventAction = ""
        objReg.EventTime = Date.UtcNow
        objReg.Frequency = 0

        SyncLock objDatabaseLock

            Try
                ' Re-encodes the first Subject header in the MIME text through EncodeHeader before
                ' the text is written.
                objMessage.Mime = CheckSubjectEncoding(objMessage.Mime)

                ' Write the mime text to the primary and backup folder
                ' We will not fail if the backup does not work but will abort if the primary fails

                Try
                    ' The primary file in Messages must be written or the message is not
                    ' registered. The backup copy below is attempted, but its failure only gets
                    ' logged.
                    If Not System.IO.Directory.Exists(strMessagesDirectory) Then
                        System.IO.Directory.CreateDirectory(strMessagesDirectory)
                    End If
                    File.WriteAllText(strMessagesDirectory + CleanMID(objMessage.MessageId) + ".mime", objMessage.Mime)
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SaveMessage] Primary MIME file was not stored. Message not registered: " & objMessage.MessageId & " " & ex.Message, True)
                    Return
                End Try

                Try
                    If Not System.IO.Directory.Exists(strMessagesBackupDirectory) Then
                        System.IO.Directory.CreateDirectory(strMessagesBackupDirectory)
                    End If
                    File.WriteAllText(strMessagesBackupDirectory + CleanMID(objMessage.MessageId) + ".mime", objMessage.Mime)
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SaveMessage] Backup MIME file was not stored. Continuing with primary message: " & objMessage.MessageId & " " & ex.Message, True)
                End Try


                objReg.MessageId = objMessage.MessageId
                objReg.Time = FormatTime(objMessage.MessageDate)
                objReg.Sender = objMessage.Sender
                If objMessage.Source Is Nothing Then
                    objReg.Source = ""
                Else
                    objReg.Source = objMessage.Source
                End If
                If objMessage.SOLRITRAOriginator Is Nothing Then
                    objReg.SOLRITRAOriginator = ""
                Else
                    objReg.SOLRITRAOriginator = objMessage.SOLRITRAOriginator
                End If
                If objMessage.SOLRITRADestination Is Nothing Then
                    objReg.SOLRITRADestination = ""
                Else
                    objReg.SOLRITRADestination = RemoveControl(objMessage.SOLRITRADestination)
                End If
                If objMessage.RoutingFlag Is Nothing Then
                    objReg.RoutingFlag = ""
                Else
                    objReg.RoutingFlag = objMessage.RoutingFlag
                End If
                If objMessage.SOLRITRAPath Is Nothing Then
                    objReg.SOLRITRAPath = ""
                Else
                    objReg.SOLRITRAPath = RemoveControl(objMessage.SOLRITRAPath)
                End If
                If objMessage.Location Is Nothing Then
                    objReg.Location = ""
                Else
                    objReg.Location = objMessage.Location
                End If
                If objMessage.Forwarded Is Nothing Then
                    objReg.Forwarded = ""
                Else
                    objReg.Forwarded = objMessage.Forwarded
                End If
                If objMessage.Replied Is Nothing Then
                    objReg.Replied = ""
                Else
                    objReg.Replied = objMessage.Replied
                End If
                If objMessage.Acknowledged Is Nothing Then
                    objReg.Acknowledged = ""
                Else
                    objReg.Acknowledged = objMessage.Acknowledged
                End If
                If objMessage.AttachmentsOpened Is Nothing Then
                    objReg.AttachmentsOpened = ""
                Else
                    objReg.AttachmentsOpened = objMessage.AttachmentsOpened
                End If
                Dim strToDisplay As String
                ' Example: one To and one Cc address give "A...", using the first To address; a
                ' single To address gives "A"; no To and no Cc gives "".
                If objMessage.ToAddresses.Count + objMessage.CcAddresses.Count > 1 Then
                    strToDisplay = objMessage.ToAddresses(0) + "..."
                ElseIf objMessage.ToAddresses.Count = 1 Then
                    strToDisplay = objMessage.ToAddresses(0)
                Else
                    strToDisplay = ""
                End If
                ' Precedence and size are stored as text. TryParseRegisterRecord requires both to
                ' parse as integers when the register is loaded again.
                objReg.Precedence = CInt(objMessage.Precedence).ToString()
                objReg.Attachment = (objMessage.Attachments.Count > 0).ToString()
                objReg.Unread = objMessage.Unread.ToString()
                objReg.CSize = objMessage.FormattedSize.ToString()
                objReg.Subject = objSELSALORInterop.DecodeHeader(objMessage.Subject)
                objReg.Folder = strFolder
                objReg.PeerToPeer = objMessage.PeerToPeer.ToString
                objReg.MessageServer = objMessage.MessageServer
                objReg.DownloadServer = objMessage.DownloadServer
                objReg.ToDisplay = strToDisplay
                objReg.Flags = objMessage.Flags

                Try
                    ' A time CDate cannot parse is logged and replaced in objReg.
                    Dim dttCheck As Date = CDate(objReg.Time)
                Catch
                    Exceptions("[SaveMessage] Bad time value " + objReg.Time + " for message " + objReg.MessageId, True)
                    objReg.Time = FormatTime(Date.UtcNow)
                End Try

                ' For a MID already in the register, the existing entry is left as it is,
                ' including its folder and flags, although the MIME files above have been
                ' rewritten.
                Dim blnNewMessage As Boolean = (dicRegister.ContainsKey(objMessage.MessageId) = False)
                If blnNewMessage Then

                    ' This is a new message. Write the register record
                    dicRegister.Add(objMessage.MessageId, objReg)
                    blnNeedRegistryWrite = True
                    ScheduleWriteRegistry()

                End If

                ' Parse the To, Cc, Bcc address fields and add them to the destination selection
                Dim intPrecedence As Integer = (5 - CInt(objMessage.Precedence)) * 150000 + objMessage.FormattedSize
                ' The destination priority uses the same precedence and size formula as
                ' GetOutboxMessageIDList.
                Dim lstAddresses As List(Of String) = objMessage.ToAddresses
                lstAddresses.AddRange(objMessage.CcAddresses)

                ' Each address is added to the list and appended as one line to Destinations.txt.
                ' If the append fails, a message box is shown but the in-memory entry stays.
                If blnNewMessage Then
                For Each strAddress As String In lstAddresses

                    Dim objDestination As DestinationEntry
                    objDestination.MessageId = objMessage.MessageId
                    objDestination.Priority = intPrecedence.ToString()
                    objDestination.Destination = strAddress
                    objDestination.ForwardedTo = ""
                    lstDestinations.Add(objDestination)

                    Dim strDestination As String = objDestination.MessageId + Chr(1) + objDestination.Priority + Chr(1) + objDestination.Destination + Chr(1) + objDestination.ForwardedTo + vbCrLf
                    Try
                        My.Computer.FileSystem.WriteAllText(strDestinationsFilePath, strDestination, True)
                    Catch
                        MsgBox("[SaveMessage] Unable to create " + strDestinationsFilePath + "  " + Err.Description)
                    End Try
                Next strAddress
                End If

            Catch
                Exceptions("[SaveMessage2] " + Err.Description, True)
            End Try

        End SyncLock

        ' Save the MID in the bad MIDs seen table. This table rejects attempts to download
        ' the same message repeatedly when a message version for a large message without an attachment
        ' is rejected for size.

        Me.AddMidSeen(objReg.MessageId)

        ' Automatic actions run only after the message is stored. A failure in them is logged and
        ' does not undo the save.
        Try
            ProcessStoredMessageAutomaticActions(objMessage, blnIncomingMessage, blnArchiveImport)
        Catch
            Exceptions("[SaveMessage.AutomaticActions] " + Err.Description, True)
        End Try

        MessageEventLog("*** Message " & objReg.MessageId & " posted to " & strFolder, True)
        ' Folder names are compared without case. Only Inbox and Outbox raise notifications.
        If strFolder = "Inbox" Then
            NewIncomingMessage(objMessage)
        End If
        If strFolder = "Outbox" Then
            NewOutgoingMessage(objReg.MessageId)
        End If

    End Sub
    ''' <summary>
    ''' Only messages from the sender SERVICE that did not arrive over unauthenticated P2P are
    ''' considered. Three kinds are consumed: channel-list updates with source SYSTEM (an
    ''' attachment, or JSON answering the configured VHF or HF request), and query-catalog lists
    ''' with source SELSALOR. Everything else returns False and is stored normally.
    ''' </summary>
    Private Function ProcessConsumedSystemMessage(objMessage As Message) As Boolean

        ' Process a message that modified Express state and is not retained in a normal mailbox folder.
        ' Returns True if the message was fully consumed and should not be stored as a visible message.
        ' Returns False if the message must also be retained in the normal database.

        If objMessage.ReceivedViaUnauthenticatedP2P Then
            ' Unauthenticated P2P messages are never consumed, so they cannot replace channel
            ' lists or the catalog.
            Return False
        ElseIf objMessage.Sender.ToUpper() <> "SERVICE" Then
            Return False
        End If

        If objMessage.Source.ToUpper() = "SYSTEM" Then
            ' The trimmed, upper-cased body must be exactly this phrase. The channel data then
            ' comes from the first attachment.
            If objMessage.Body.Trim().ToUpper() = "SOLRITRA CHANNELS UPDATE" Then
                SOLRITRAChannelsUpdate(objMessage)
                Return True
            End If

            Dim strInquiry As String = ""
            ' Strips the nine characters of "INQUIRY: ". StartsWith compares with case, so the
            ' prefix must be upper case.
            If objMessage.Subject.StartsWith("INQUIRY: ") Then
                strInquiry = objMessage.Subject.Substring(9).Trim()
            End If

            If strInquiry <> "" Then
                If strInquiry = strChannelRequestVHF Then
                    SOLRITRAChannelsUpdateVHF(objMessage)
                    ' The pending VHF request key is removed from the INI file once its answer is
                    ' handled; the HF request has no such key here.
                    objINIFile.DeleteKey(CallsignAndQualifier(), "Channel Request VHF")
                    Return True
                ElseIf strInquiry = strChannelRequestHF Then
                    SOLRITRAChannelsUpdateHF(objMessage)
                    Return True
                End If
            End If
        End If

        ' SELSALOR catalog updates are consumed once the catalog has been processed.
        If objMessage.Source.ToUpper() = "SELSALOR" AndAlso
           (objMessage.Subject.StartsWith("INQUIRY: LIST") Or
            objMessage.Subject.StartsWith("//MARS R/INQUIRY: LIST") Or
            objMessage.Subject.StartsWith("//SHARES R/INQUIRY: LIST") Or
            objMessage.Subject.StartsWith("//SELSALOR R/INQUIRY: LIST")) Then
            ' Catalog lists are accepted with the plain subject or with the //MARS R/, //SHARES R/
            ' and //SELSALOR R/ prefixes, and they go to the global objExpressDatabase.
            objExpressDatabase.TortatraCatalogUpdate(objMessage.Body)
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Runs after the message is stored. Messages received over unauthenticated P2P get no
    ''' automatic actions. Incoming messages have form data processed, even for archive imports.
    ''' Archive imports stop there. Other messages handle nearby-station and mobile-position replies
    ''' from SERVICE/SYSTEM, ACK subjects and ping replies.
    ''' </summary>
    Private Sub ProcessStoredMessageAutomaticActions(
        objMessage As Message,
        blnIncomingMessage As Boolean,
        blnArchiveImport As Boolean)

        ' Apply automatic message actions after a message has already been stored.
        ' These actions must not block storage of the message or allow consumed-state changes
        ' to complete before the visible message is durable.

        If objMessage.ReceivedViaUnauthenticatedP2P Then
            ' The skip is logged only for incoming messages.
            If blnIncomingMessage Then
                EventsLog("*** Stored unauthenticated P2P message " & objMessage.MessageId &
                         " without performing automatic system or form-data actions.", True)
            End If
            Return
        End If

        If blnIncomingMessage Then
            CheckForFormDataAttachment(objMessage.MessageId, objMessage)
        End If

        If blnArchiveImport Then Return

        If objMessage.Sender.ToUpper() = "SERVICE" Then
            If objMessage.Source.ToUpper() = "SYSTEM" Then
                If objMessage.Subject = "INQUIRY: SELSALOR_NEARBY" Then
                    objFormData.ProcessNearestNeighbor(
                        objFormData.strNearestNeighborForm,
                        objFormData.strNearestNeighborSubject,
                        objMessage)
                ElseIf objMessage.Subject = "INQUIRY: SELSALOR_MOBILES" Then
                    objFormData.ProcessNearestNeighbor(
                        objFormData.str30DayPositionReportForm,
                        objFormData.str30DayPositionReportSubject,
                        objMessage)
                End If
            End If
        ElseIf objMessage.Subject.StartsWith("ACK:") Then
            ' StartsWith compares with case, so only subjects beginning with upper-case "ACK:" are
            ' checked here.
            CheckAcknowledgement(objMessage.Body)
        ElseIf objMessage.Body.Contains("---  Ping reply from ") Then
            CheckPingAcknowledgement(objMessage.Body)
        End If

    End Sub

    ''' <summary>
    ''' Processes every FormData.txt attachment of a message and returns True when at least one
    ''' parsed. With no message passed, the MIME is loaded and decoded by MID.
    ''' </summary>
    Public Function CheckForFormDataAttachment(strMessageId As String, Optional objMessageArg As Message = Nothing) As Boolean

        ' Check for file FormData.txt and process if present

        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then objMessage = New Message
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = Globals.objExpressDatabase.GetMime(strMessageId)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then
                Return False
            End If
        End If

        Dim blnProcessedFormData As Boolean = False
        ' One budget covers all FormData.txt parts of this message and is also handed to
        ' ParseFormDataFile.
        Dim objFormBudget As New AutomaticFormDataProcessingBudget

        For Each objAttachment In objMessage.Attachments
            If objAttachment.FileName = "FormData.txt" Then
                Try

                    If objAttachment.Image Is Nothing Then
                        EventsLog("*** Unable to process FormData.txt for message " & strMessageId & ": the decoded attachment has no content.", True)
                        Continue For
                    End If

                    ' Count every FormData.txt part AFTER MIME decoding so character-set
                    ' differences, quoted-printable conversion, or standard Base64 delivery
                    ' cannot change the automatic-processing memory estimate.
                    Dim intDecodedBytes As Integer = objAttachment.Image.Length
                    Dim strBudgetError As String = ""
                    ' A part over the remaining budget is skipped and logged, while earlier parts
                    ' that fit have already been processed.
                    If Not objFormBudget.TryConsumeAttachmentBytes(intDecodedBytes, strBudgetError) Then
                        EventsLog("*** Skipped automatic FormData.txt processing for message " & strMessageId & ": " & strBudgetError, True)
                        Continue For
                    End If

                    ' Form.Load predates ParseFormDataFile and uses Latin-1 internally for exact byte fidelity.
                    Dim strFileText As String = ByteArrayToString(objAttachment.Image)

                    ' Set the initial subject to the group subject for this form/message combination
                    If objFormData.ParseFormDataFile(objMessage, strFileText, objFormBudget) Then
                        blnProcessedFormData = True
                    End If

                Catch ex As Exception
                    Exceptions("[ExpressDatabase.CheckForFormDataAttachment] Error processing FormData.txt for message " & strMessageId & ": " & ex.ToString, True)
                    EventsLog("*** Unable to process FormData.txt for message " & strMessageId & ": " & ex.Message, True)
                End Try
            End If
        Next

        If Not blnProcessedFormData Then
            ' Special case: No FormData.txt file but the ICS! Message was addressed to us
            If objMessage.Location IsNot Nothing AndAlso objMessage.Location <> "" Then  '  Geographic coordinates indicate this is an auto response file
                ' With no parsed form data, a message that carries a location still gets a map
                ' entry.
                Dim objEntry As FormRecord = Globals.objFormData.MakeMessageMapEntry(objMessage)
                If objEntry IsNot Nothing Then Globals.objFormData.AddIncomingFormDataRecord(objEntry)
            End If
        End If

        Return blnProcessedFormData

    End Function
    ''' <summary>
    ''' Re-encodes the first "Subject: " header in the MIME text. Example: in "Subject: Hello"
    ''' followed by CR, the start index lands on H and the end index on the CR, so "Hello" is
    ''' encoded and spliced back. Text with no such header, or no CR after it, is returned
    ''' unchanged.
    ''' </summary>
    Private Function CheckSubjectEncoding(strInput As String) As String

        Dim intFirst As Integer
        intFirst = strInput.IndexOf("Subject: ")
        If intFirst < 0 Then Return strInput

        intFirst += 9
        Dim intLast As Integer = strInput.IndexOf(vbCr, intFirst)
        If intLast < 0 Then Return strInput

        Dim strSubject As String = strInput.Substring(intFirst, intLast - intFirst)
        strSubject = objSELSALORInterop.EncodeHeader(strSubject)

        Return strInput.Substring(0, intFirst) + strSubject + strInput.Substring(intLast)

    End Function
    ''' <summary>
    ''' Example: "Work;" plus "Club" gives "Work;Club;", so the stored list must end with ";" for
    ''' names to stay separated. The lookup is case-sensitive. After a change the INI file is
    ''' flushed and the main folder lists are rebuilt.
    ''' </summary>
    Public Sub MakePersonalFolder(strFolder As String)

        ' See if a folder is listed on the personal folders list in the INI file
        ' If not it adds it to the list
        Dim strFolders As String = objINIFile.GetPersonalFolders()
        Dim strFolderNames() As String = strFolders.Split(";")

        If Not strFolderNames.Contains(strFolder) Then
            strFolders = strFolders + strFolder + ";"
            objINIFile.WriteString(CallsignAndQualifier(), "Personal Folders", strFolders)
            objINIFile.Flush()
            Main.InitializeFolderLists(strFolder)
        End If

    End Sub
    Public Function IsServiceMessage(strMessageID As String, Optional objMessageArg As Message = Nothing) As Boolean

        ' True if this is a Tortatra Service message

        Dim objMessage As Message = objMessageArg
        ' The MIME is loaded and decoded only when no message is passed, or when the passed one
        ' has no MIME.
        If objMessage Is Nothing Then objMessage = New Message
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = Globals.objExpressDatabase.GetMime(strMessageID)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then
                Return False
            End If
        End If

        ' Without both a sender and a source the message is not treated as a service message.
        If objMessage.Sender Is Nothing Or objMessage.Source Is Nothing Then Return False

        Dim strFrom As String = objMessage.Sender.Trim.ToLower
        Dim strSource As String = objMessage.Source.ToLower
        ' A sender starting with service, system or aprsemail, or containing query-reply, counts
        ' as a service message, as does a source of solritra_relay or system; all are compared in lower
        ' case.
        If strFrom.StartsWith("service") Or strFrom.StartsWith("system") Or strFrom.StartsWith("aprsemail") Or strFrom.Contains("query-reply") Then Return True
        If strSource = "solritra_relay" Or strSource = "system" Then Return True

        Return False

    End Function
    Public Function IsAcknowledgementMessage(strMessageID As String, Optional objMessageArg As Message = Nothing) As Boolean

        ' True if this is a Tortatra Service acknowledgement message
        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then objMessage = New Message
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = Globals.objExpressDatabase.GetMime(strMessageID)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then
                Return False
            End If
        End If

        ' The subject is lower-cased and colons become spaces before decoding. Example: "ACK:
        ' Hello" becomes "ack  hello", which starts with "ack ".
        Dim strSubject As String = objSELSALORInterop.DecodeHeader(objMessage.Subject.ToLower.Replace(":"c, " "c))
        If strSubject.StartsWith("ack ") Or strSubject.Contains(" ack ") Then Return True

        ' Without an ACK subject, the body is tested with blnMarkAcknowledged False, so nothing in
        ' the register changes.
        Return Globals.objExpressDatabase.CheckAcknowledgement(objMessage.Body, False)

    End Function
    Public Function IsPingAcknowledgement(strMessageID As String, Optional objMessageArg As Message = Nothing) As Boolean

        ' True if this is a ping reply message
        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then objMessage = New Message
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = Globals.objExpressDatabase.GetMime(strMessageID)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then
                Return False
            End If
        End If

        ' Uses the same parse as CheckPingAcknowledgement but only reports whether the marker, "
        ' for " and the closing "  ---" are all present.
        Dim intIndex As Integer = objMessage.Body.IndexOf("---  Ping reply from ")
        If intIndex < 0 Then Return False
        Dim intStart As Integer = objMessage.Body.IndexOf(" for ", intIndex + 20)
        If intStart < 0 Then Return False
        intStart += 5
        Dim intEnd As Integer = objMessage.Body.IndexOf("  ---", intIndex + 12)
        If intEnd < 0 Then Return False

        Return True

    End Function
    ''' <summary>
    ''' The body must contain the standard acknowledgement text and a "Message-ID:" line, as built
    ''' by PostMessageReadAcknowledgement. The ID after that label is marked acknowledged when
    ''' requested. Returns True whenever both are found, even if the ID is unknown.
    ''' </summary>
    Public Function CheckAcknowledgement(strBody As String, Optional blnMarkAcknowledged As Boolean = True) As Boolean

        ' True if this is a Tortatra Service acknowledgement message

        If Not strBody.Contains(strMessageAcknowledgementText) Then Return False

        Dim intIndex As Integer = strBody.IndexOf("Message-ID:")
        If intIndex < 0 Then Return False
        ' Adds 12 to skip "Message-ID:" (11 characters) plus the one space
        ' PostMessageReadAcknowledgement writes after it.
        intIndex += 12
        If intIndex > strBody.Length Then intIndex = strBody.Length

        Dim intEnd As Integer = intIndex + 1

        ' Reads up to 25 characters, stopping at the first character after the first that is not a
        ' letter or digit. Example: "Message-ID: ABC123DEF456" followed by CRLF gives
        ' "ABC123DEF456". If all 24 checked characters are letters or digits, the loop leaves
        ' intEnd at intIndex + 25.
        For intEnd = intIndex + 1 To intIndex + 24
            If intEnd >= strBody.Length OrElse Not Char.IsLetterOrDigit(strBody(intEnd)) Then
                Exit For
            End If
        Next intEnd

        Dim strID As String = strBody.Substring(intIndex, Math.Min(intEnd, strBody.Length) - intIndex)

        ' MessageSent is raised only when the flag actually changed, so a repeated ACK does not
        ' raise it again.
        If blnMarkAcknowledged AndAlso SetMessageAcknowledged(strID, True) Then objMain.MessageSent()

        Return True

    End Function
    ''' <summary>
    ''' Extracts the ID between " for " and the closing "  ---". Example: "---  Ping reply from X
    ''' for ABC  ---" gives "ABC". That ID is then marked acknowledged when requested.
    ''' </summary>
    Public Function CheckPingAcknowledgement(strBody As String, Optional blnMarkAcknowledged As Boolean = True) As Boolean

        ' True if this is a ping reply message

        Dim intIndex As Integer = strBody.IndexOf("---  Ping reply from ")
        If intIndex < 0 Then Return False
        Dim intStart As Integer = strBody.IndexOf(" for ", intIndex + 20)
        If intStart < 0 Then Return False
        intStart += 5

        Dim intEnd As Integer = strBody.IndexOf("  ---", intIndex + 12)
        If intEnd < 0 Then Return False

        Dim strID As String = strBody.Substring(intStart, intEnd - intStart)

        If blnMarkAcknowledged AndAlso SetMessageAcknowledged(strID, True) Then objMain.MessageSent()

        Return True

    End Function
    ''' <summary>
    ''' Works from the files on disk, not from memory. It makes sure Registry.txt exists, collects
    ''' the MIDs it lists, deletes top-level .mime files for other MIDs, and drops Destinations.txt
    ''' lines for unlisted MIDs.
    ''' </summary>
    Private Sub ScrubDatabase()

        ' Remove any destinations that reference non existant registry entries
        ' Remove any physical messages that are not in the registry

        WaitForRegistryWrite()  ' Make sure we have a coherent database 


        ' Make an empty database if not found
        If Not File.Exists(strRegisterFilePath) Then
            Try
                File.WriteAllText(strRegisterFilePath, "")
                ' Writing the empty file was synchronous, so nothing is left pending.
                blnRegistryWritePending = False
            Catch ex As Exception
                Exceptions("[ExpressDatabase.ScrubDatabase] " & ex.Message, True)
                MessageBox.Show("Unable to write to " & strRegisterFilePath + vbCrLf + "Please try rebooting Windows.")
                Return
            End Try
        End If

        ' Read in the registry
        Dim strRegistry As String = ""
        Try
            strRegistry = File.ReadAllText(strRegisterFilePath).Trim
        Catch
            MessageBox.Show("Unable to open " & strRegisterFilePath + vbCrLf + "Please try rebooting Windows.")
            Return
        End Try

        Dim dicMids As New Dictionary(Of String, String)

        Dim strRegReader As New StringReader(strRegistry)
        Do
            Dim strLine As String = strRegReader.ReadLine
            If strLine Is Nothing Then Exit Do
            Dim strFields() As String = strLine.Split(Chr(1))
            ' The first field of each line is the MID. Each is recorded once, and empty first
            ' fields are skipped.
            If strFields(0) <> "" And dicMids.ContainsKey(strFields(0)) = False Then
                dicMids.Add(strFields(0), "")
            End If
        Loop

        ' Delete any MIME files whose message ID is not in the registry
        Try
            Dim lstFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            lstFiles = My.Computer.FileSystem.GetFiles(strMessagesDirectory, FileIO.SearchOption.SearchTopLevelOnly, "*.mime")
            For Each strFile As String In lstFiles
                Try
                    ' Removes ".mime" and takes the last path segment, then compares it
                    ' case-sensitively with the register MIDs. Files whose name matches no MID are
                    ' deleted, and per-file errors are ignored.
                    strFile = strFile.Replace(".mime", "")
                    Dim strFields() As String = strFile.Split("\"c, "/"c)
                    If Not dicMids.ContainsKey(strFields(strFields.GetUpperBound(0))) Then
                        File.Delete(strFile + ".mime")
                    End If
                Catch
                End Try
            Next strFile
        Catch
            Exceptions("ExpressDatabase.ScrubDatabase exception deleting mime files: " + Err.Description, True)
        End Try

        ' Scrub the Destinations.txt file
        Dim blnModified As Boolean
        ' With no destinations file there is nothing more to check.
        If Not File.Exists(strDestinationsFilePath) Then Return ' No file to check so we are done
        blnModified = False  ' Assume nothing is deleted

        Dim strDestinations As String = File.ReadAllText(strDestinationsFilePath).Trim
        Dim strDestReader As New StringReader(strDestinations)
        Dim sbDestinations As New Text.StringBuilder

        Do
            Dim strLine As String = strDestReader.ReadLine
            ' In Visual Basic, Nothing = "" is True, so both the end of the text and a blank line
            ' end the scan. The text was trimmed, so trailing blank lines do not cut it short.
            If strLine = "" Then Exit Do

            Try
                Dim strFields() As String = strLine.Split(Chr(1))
                If dicMids.ContainsKey(strFields(0)) Then   ' This is a valid entry
                    sbDestinations.Append(strLine + vbCrLf)
                Else
                    ' This entry no longer has a registry entry so do not copy it
                    blnModified = True
                End If
            Catch

            End Try
        Loop
        ' The file is rewritten only when at least one line was dropped.
        If blnModified Then
            Try
                File.WriteAllText(strDestinationsFilePath, sbDestinations.ToString)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.ScrubDatabase] " & ex.Message, True)
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Validates the received catalog text as a whole and replaces SELSALOR Catalog.txt only when
    ''' validation succeeds. Invalid records are removed and counted. An open catalog dialog is
    ''' reloaded afterwards.
    ''' </summary>
    Public Sub TortatraCatalogUpdate(strData As String)

        ' Replace the SELSALOR Catalog.txt file with this update

        ' Make sure that the file is not a hostile file disguised as a Tortatra supplied file update
        Dim strCleanFile As String = ""
        Dim intRetained As Integer
        Dim intDiscarded As Integer
        ' Any validation error rejects the whole update and leaves the old catalog in place.
        Dim strCleanError As String = CleanCatalogUpdateMessage(strData, strCleanFile, intRetained, intDiscarded)
        If strCleanError <> "" Then
            Exceptions("[ExpressDatabase.TortatraCatalogUpdate] Rejected catalog update: " + strCleanError, True)
            EventsLog("*** Rejected SELSALOR Catalog update: " + strCleanError, True)
            Main.UpdateMainStatusBar(Nothing, "*** The received Tortatra queries update was not valid ***", False)
            Return
        End If

        Try
            File.WriteAllText(strDataDirectory + "SELSALOR Catalog.txt", strCleanFile)
            EventsLog("Received and processed SELSALOR Catalog update message. Accepted " & intRetained.ToString() & " records; removed " & intDiscarded.ToString() & " invalid records.", True)
        Catch ex As Exception
            Exceptions("[ExpressDatabase.TortatraCatalogUpdate] " & ex.Message, True)
            MsgBox("Unable to create SELSALOR Catalog.txt: " + ex.Message)
            Return
        End Try


        ' Reloads the catalog dialog only while it exists and has not been disposed.
        If dlgSELSALORCatalog IsNot Nothing AndAlso dlgSELSALORCatalog.IsDisposed = False Then
            dlgSELSALORCatalog.SELSALORCatalogLoad() ' Refresh SELSALOR catalog
        End If

        Main.UpdateMainStatusBar(Nothing, "*** The Tortatra queries table has just been updated ***", False)


    End Sub
    Public Sub CheckAutomaticBackup(dttTimeNow As Date)

        ' Check for an automatic backup
        SyncLock objLogLock

            ' A missing stamp reads as 1990, so the first check always backs up. Example: with an
            ' interval of 7, a backup runs once 7 days have passed since the last one.
            Dim dttLastBackup As Date = objINIFile.GetFormattedDate(CallsignAndQualifier(), "Last database backup", New Date(1990, 1, 1))
            Dim dttNextBackup As Date = dttLastBackup.AddDays(intBackupInterval)
            If dttNextBackup <= dttTimeNow Then
                BackupDatabases(dttTimeNow)
            End If

        End SyncLock

    End Sub
    Public Function BackupDatabases(dttTimeNow As Date) As Boolean


        ' Pending register changes are written first so the backup copies of Registry.txt are
        ' current.
        WriteRegistry("Backup")

        ' The 14-digit stamp goes into every backup file name. Restore and purge read it back with
        ' Substring(…, 14).
        Dim strDate As String = Format(dttTimeNow, "yyyyMMddHHmmss")
        ' "u" is the universal sortable date format, and it is written to the INI file as the last
        ' backup time.
        Dim strNetworkTime As String = Format(dttTimeNow, "u")
        Dim blnReturn As Boolean = True

        ' Backup the files that we use
        For Each strCallsign As String In GetCallsignArray()
            ' Every configured callsign is backed up. The result is False if any single file
            ' failed to copy.
            If BackupCallsignDatabases(strCallsign, strDate, dttTimeNow) = False Then blnReturn = False
        Next strCallsign

        objINIFile.WriteString(CallsignAndQualifier(), "Last database backup", strNetworkTime)

        ' Written again after the INI update so that any register change made during the backup is
        ' on disk.
        WriteRegistry("Backup")

        BackupIniFile(strDate)

        Return blnReturn

    End Function
    ''' <summary>
    ''' Copies the application INI file into iniBackup, with the stamp in the copy's name. Failure
    ''' to create the folder or to copy is only logged.
    ''' </summary>
    Private Sub BackupIniFile(strBackupDate As String)

        Dim strIniBackupFolder As String = strExecutionDirectory + "iniBackup\"

        Try
            If Not IO.Directory.Exists(strIniBackupFolder) Then
                IO.Directory.CreateDirectory(strIniBackupFolder)
            End If
        Catch
            Exceptions("[BackupIniFile] Unable to create folder. " + Err.Description, True)
            Return
        End Try

        Dim strIniFile As String = strExecutionDirectory + Application.ProductName + ".ini"
        Dim strBackupFile As String = strIniBackupFolder + "SOLRITRA Express_" + strBackupDate + ".ini"

        Try
            FileCopy(strIniFile, strBackupFile)
        Catch ex As Exception
            Exceptions("[BackupIniFile] " + Err.Description, True)
        End Try

    End Sub
    Private Function BackupCallsignDatabases(strCallsign As String, strCurrentDate As String, dttTime As Date) As Boolean

        Dim blnReturn As Boolean = True

        ' Tries every listed file and keeps going after a failure, returning False if any one
        ' failed.
        For Each strDatabaseName As String In strDatabaseNames
            If BackupOneDatabase(strCallsign, strDatabaseName, strCurrentDate, dttTime) = False Then
                blnReturn = False
            End If
        Next strDatabaseName

        Return blnReturn

    End Function
    ''' <summary>
    ''' Copies one data file of a callsign into its Backup folder. Example: "Group Addresses.txt"
    ''' becomes "Group Addresses_" + stamp + ".txt". A missing source file is not a failure.
    ''' </summary>
    Private Function BackupOneDatabase(strCallsign As String, strName As String, strCurrentDate As String, dttTime As Date) As Boolean

        Dim blnReturn As Boolean

        Try

            Dim strError As String = ""
            Dim blnResult As Boolean = True

            ' The local strDataDirectory hides the shared one, so each callsign's own Data folder
            ' is used.
            Dim strDataDirectory As String = strExecutionDirectory + strCallsign + "\Data\"
            Dim strBackupDirectory As String = strDataDirectory + "Backup\"

            ' Split the name into pieces
            Dim intSplit As Integer = strName.IndexOf("."c)
            Dim strMainName As String = strName.Substring(0, intSplit)
            Dim strExtension As String = strName.Substring(intSplit)

            Dim strExistingName As String = strDataDirectory + strName
            Dim strBackupName As String = strBackupDirectory + strMainName + "_" + strCurrentDate + strExtension

            If Not Directory.Exists(strBackupDirectory) Then
                Directory.CreateDirectory(strBackupDirectory)
            End If

            If My.Computer.FileSystem.FileExists(strExistingName) Then
                ' Copy the existing file to a new name
                Try
                    ' An existing backup with the same stamp is deleted first, because File.Copy
                    ' without overwrite would fail.
                    File.Delete(strBackupName)
                    File.Copy(strExistingName, strBackupName)
                    ' Both times are set to the backup time, so age-based purges judge the copy by
                    ' when the backup was made.
                    File.SetCreationTimeUtc(strBackupName, dttTime)
                    File.SetLastWriteTimeUtc(strBackupName, dttTime)
                Catch ex As Exception
                    blnResult = False
                    strError = ex.Message
                End Try
            End If

            If blnResult = False Then
                EventsLog("Error backing up " & strExistingName & ": " & strError, True)
            End If

            blnReturn = blnResult
        Catch
            Exceptions("[Globals.BackupOneDatabase] " + Err.Description, True)
            blnReturn = False
        End Try

        Return blnReturn

    End Function
    Public Sub PurgeOldBackups(dttTimeNow As Date)

        Dim strBackupDirectory As String

        SyncLock objLogLock

            ' Write out real logs and delete any backups that are too old
            For Each strCallsign As String In GetCallsignArray()

                ' Per callsign: data backups are kept at least 30 days, capped by count and age
                ' settings, then message backups and Temp files are purged.
                strBackupDirectory = strExecutionDirectory + strCallsign + "\Data\Backup\"
                PurgeCallsignBackups(dttTimeNow, strBackupDirectory, 30, intMaxBackupFilesCallsign, intBackupExpiration)
                PurgeCallsignBackupMessages(dttTimeNow, strCallsign)
                PurgeCallsignTempFiles(dttTimeNow, strExecutionDirectory + strCallsign + "\Temp\")
            Next strCallsign

            ' Purge the iniBackup folder
            strBackupDirectory = strExecutionDirectory + "iniBackup\"
            ' INI backups are kept at least 30 days and at most 360, capped by
            ' intMaxIniBackupFiles.
            PurgeCallsignBackups(dttTimeNow, strBackupDirectory, 30, intMaxIniBackupFiles, 360)

            ' Purge MM temp files
            strBackupDirectory = strExecutionDirectory + "MMTemp\"
            ' MMTemp files older than 7 days and log files older than 30 days are deleted from the
            ' top level of each folder.
            PurgeTempFiles(strBackupDirectory, 7)

            ' Purge log files
            strBackupDirectory = strExecutionDirectory + "Logs\"
            PurgeTempFiles(strBackupDirectory, 30)

        End SyncLock


    End Sub
    ''' <summary>
    ''' Walks the backups oldest first. A file is deleted only if it is older than intMinDaysSaved
    ''' and either older than intMaxDaysOld or the count is still above intMaxFilesSaved. At least 7
    ''' files, or intMaxFilesSaved if smaller, always remain. Example: with limits of 30, 100 and
    ''' 90, a 40-day-old file goes only while there are more than 100 files, and a 100-day-old file
    ''' goes while there are more than 7.
    ''' </summary>
    Private Sub PurgeCallsignBackups(dttTimeNow As Date, strBackupDirectory As String, intMinDaysSaved As Integer, intMaxFilesSaved As Integer, intMaxDaysOld As Integer)

        Try

            Dim intMinFilesRetained As Integer = 7
            Dim strOldestDate As String = Format(dttTimeNow.AddDays(-intMaxDaysOld), "yyyyMMddHHmmss") ' Delete files before this date
            Dim strSafeDate As String = Format(dttTimeNow.AddDays(-intMinDaysSaved), "yyyyMMddHHmmss") ' Never delete files after this date
            ' The minimum kept can never exceed the maximum allowed.
            If intMaxFilesSaved < intMinFilesRetained Then intMinFilesRetained = intMaxFilesSaved

            If Directory.Exists(strBackupDirectory) Then

                Dim lstFiles As List(Of String) = GetSortedFileList(strBackupDirectory)

                ' We will first test if there are more backup files than needed and delete any that do not fit the criteria.

                Dim intFileCount As Integer = lstFiles.Count
                ' Deletion stops as soon as the count reaches the minimum to keep. A file that
                ' fails to delete is not counted.
                For Each strFile As String In lstFiles
                    ' Stop when we have reached a minimum
                    If intFileCount <= intMinFilesRetained Then Exit For

                    Dim intIndex As Integer = strFile.IndexOf("_")
                    If intIndex > 0 Then
                        Dim strDate As String = strFile.Substring(intIndex + 1, 14)
                        ' Both sides are 14-digit stamps, so comparing them as strings gives
                        ' chronological order.
                        If strDate < strSafeDate And (strDate < strOldestDate Or intFileCount > intMaxFilesSaved) Then
                            ' We will only delete a file in the safe date range if it is too old or we have too many files
                            Try
                                File.Delete(strFile)
                                intFileCount -= 1
                            Catch

                            End Try
                        End If
                    End If
                Next strFile
            End If
        Catch
            Exceptions("[Globals.PurgeOldDatabaseBackups] " + Err.Description, True)
        End Try

    End Sub
    ''' <summary>
    ''' Sorts backup paths by the 14-digit stamp after the first "_" by prefixing each path with
    ''' stamp and "_". It sorts, then strips those first 15 characters. Paths without "_" are left
    ''' out.
    ''' </summary>
    Private Function GetSortedFileList(strBackupDirectory As String) As List(Of String)

        ' Get a list of the names of the files in the backup directory sorted by the date

        Dim lstFiles As New List(Of String)

        If Directory.Exists(strBackupDirectory) Then

            Dim lstNames As New List(Of String)

            Dim strFilePaths As String() = Directory.GetFiles(strBackupDirectory)

            For Each strFilePath As String In strFilePaths

                Dim intIndex As Integer = strFilePath.IndexOf("_")
                If intIndex > 0 Then
                    Dim strDate As String = strFilePath.Substring(intIndex + 1, 14)
                    lstNames.Add(strDate + "_" + strFilePath)
                End If
            Next strFilePath

            lstNames.Sort()

            For Each strName As String In lstNames
                lstFiles.Add(strName.Substring(15))
            Next strName

        End If

        Return lstFiles

    End Function
    Private Sub PurgeCallsignBackupMessages(dttTimeNow As Date, strCallsign As String)

        Dim dttTime As Date

        Try

            ' Minimum time of 1 year because few 
            ' persons with lots of messages would be 
            ' inconvenienced by retaining only 30 days
            Dim intExpirationDays As Integer = intBackupExpiration
            ' Message backups are kept at least 365 days, even when intBackupExpiration is
            ' shorter.
            If intExpirationDays < 365 Then intExpirationDays = 365

            Dim dttDeleteBefore As Date = dttTimeNow.AddDays(-intExpirationDays)

            ' Get the backup messages directory
            Dim strBackupDirectory As String = strExecutionDirectory + strCallsign + "\MessagesBackup\"

            If Directory.Exists(strBackupDirectory) Then

                Dim lstFiles As List(Of String) = Globals.GetFilesSortedByDate(strBackupDirectory, False)
                Dim intFileNumber As Integer = 0

                For Each strFile As String In lstFiles

                    ' Stops once the remaining count is at or below intMaxBackupFilesCallsign. The
                    ' counter advances only on a successful delete. Example: with 120 files and a
                    ' limit of 100, at most 20 are deleted.
                    If lstFiles.Count - intFileNumber <= intMaxBackupFilesCallsign Then Exit For   ' Don't delete the 100 (or as configured) most recent files

                    Dim dttCreationTime As Date = File.GetCreationTimeUtc(strFile)
                    dttTime = File.GetLastWriteTimeUtc(strFile)

                    ' A file goes when either its creation time or its last-write time is before
                    ' the cutoff.
                    If dttCreationTime < dttDeleteBefore Or dttTime < dttDeleteBefore Then
                        Try
                            File.Delete(strFile)
                            intFileNumber += 1

                        Catch

                        End Try
                    End If
                Next

            End If
        Catch
            Exceptions("[PurgeCallsignBackupMessages] " + Err.Description, True)
        End Try

    End Sub
    Private Sub PurgeCallsignTempFiles(dttTimeNow As Date, strTempDirectory As String)

        ' Delete temp files older than 2 days
        ' They should normally have been deleted 

        Try
            ' Deletes Temp files created more than 2 days before dttTimeNow. Any error ends the
            ' pass and is logged.
            If Directory.Exists(strTempDirectory) Then
                Dim dttCreationTime As Date

                For Each strFile As String In Directory.GetFiles(strTempDirectory)
                    dttCreationTime = File.GetCreationTimeUtc(strFile)
                    If dttTimeNow.Subtract(dttCreationTime).TotalDays > 2 Then
                        File.Delete(strFile)
                    End If
                Next strFile

            End If
        Catch
            Exceptions("[Globals.PurgeCallsignTempFiles] " + Err.Description, True)
        End Try

    End Sub
    Public Function PurgeTempFiles(strFolder As String, intDaysOld As Integer) As Integer

        ' Purge temporary files from a given folder
        ' Returns the number of files deleted

        If Not Directory.Exists(strFolder) Then Return 0

        ' Age is taken from the last-write time. Only the top level of the folder is searched, and
        ' any error ends the pass, returning the number deleted so far.
        Dim dttNow As Date = Date.UtcNow
        Dim intFilesDeleted As Integer = 0

        Try

            Dim di As New IO.DirectoryInfo(strFolder)
            If di Is Nothing Then Return 0

            For Each fiFile As FileInfo In di.GetFiles("*.*", IO.SearchOption.TopDirectoryOnly)   ' MM archive files may be in folders under Temp
                If (dttNow - fiFile.LastWriteTimeUtc).TotalDays > intDaysOld Then
                    File.Delete(fiFile.FullName)
                    intFilesDeleted += 1
                End If
            Next

        Catch
        End Try

        Return intFilesDeleted

    End Function
    Public Function SetupRestoreDates() As List(Of String)

        Dim lstFilePaths As New List(Of String)

        ' Set up the restore dates dialog box
        Try
            ' Collects the 14-digit stamps from Registry_<stamp>.txt names in the Backup folder
            ' and returns them newest first, by sorting ascending and then reversing.
            Dim intIndex As Integer
            Dim strDirectory As String = strDataDirectory + "Backup\"
            If Directory.Exists(strDirectory) Then
                Dim strFileNames As String() = Directory.GetFiles(strDirectory)

                For Each strFilePath As String In strFileNames
                    intIndex = strFilePath.IndexOf("Registry_")
                    If intIndex > 0 And strFilePath.EndsWith(".txt") Then
                        lstFilePaths.Add(strFilePath.Substring(intIndex + 9, 14))
                    End If
                Next strFilePath

            End If
        Catch
            Exceptions("[Globals.SetupRestoreDates] " + Err.Description, True)
        End Try

        lstFilePaths.Sort()
        lstFilePaths.Reverse()

        Return lstFilePaths

    End Function
    ''' <summary>
    ''' Returns False at once if there is no Backup folder. Otherwise each listed file with the
    ''' chosen stamp replaces the current one, and listed files with no backup for that stamp are
    ''' left as they are. The in-memory tables are not reloaded here.
    ''' </summary>
    Public Function RestoreDatabases(strDate As String) As Boolean

        Dim blnReturn As Boolean = True

        Dim strBackupDirectory As String = strDataDirectory + "Backup\"

        If Directory.Exists(strBackupDirectory) = False Then
            Return False
        Else
            ' Pending register changes are written before the files are replaced.
            WriteRegistry("Backup")

            For Each strDatabaseName As String In strDatabaseNames
                If RestoreOneDatabase(strDatabaseName, strDate) = False Then
                    blnReturn = False
                End If
            Next strDatabaseName

            ReportEvent("UseDatabaseBackup", strDate)
            MessageEventLog("*** Message databases restored to " & strDate, True)

        End If

        ' Clearing the flag keeps Close from writing in-memory contacts over the restored
        ' Contacts.txt.
        blnContactsDirty = False

        Return blnReturn

    End Function
    Private Function RestoreOneDatabase(strName As String, strDate As String) As Boolean

        Dim blnReturn As Boolean = True

        Try

            ' Splits at the first dot to rebuild the backup name: main name, "_", the chosen
            ' stamp, then the extension.
            Dim intSplit As Integer = strName.IndexOf("."c)
            Dim strMainName As String = strName.Substring(0, intSplit)
            Dim strExtension As String = strName.Substring(intSplit)

            Dim strRestoreFilePath As String = strDataDirectory + "Backup\" + strMainName + "_" + strDate + strExtension
            Dim strExistingFilePath As String = strDataDirectory + strName

            ' A missing backup counts as success. Otherwise the current file is deleted and the
            ' backup copied in; only a failed copy returns False.
            If File.Exists(strRestoreFilePath) Then
                If File.Exists(strExistingFilePath) Then
                    Try
                        File.Delete(strExistingFilePath)
                    Catch
                    End Try
                End If
                Try
                    File.Copy(strRestoreFilePath, strExistingFilePath)
                Catch
                    blnReturn = False
                End Try
            End If

        Catch ex As Exception

            Exceptions("[Globals.RestoreOneDatabase] " + Err.Description, True)
            blnReturn = False
        End Try

        Return blnReturn

    End Function
    Public Function RestoreMessages(strDate As String) As Boolean


        ' Restore messages from the backup file without altering the folder
        Dim blnReturn As Boolean = True

        ' Copies every file in MessagesBackup over Messages, whatever the stamp passed in. The
        ' register is not changed, so a copied MIME file whose MID is not registered is removed by
        ' the next ScrubDatabase.
        Try

            If Directory.Exists(strMessagesBackupDirectory) Then
                Dim strBackupName As String
                For Each strName As String In Directory.GetFiles(strMessagesBackupDirectory)
                    Dim intSlash As Integer = strName.LastIndexOf("\")
                    If File.Exists(strName) And intSlash > 0 Then
                        strBackupName = strMessagesDirectory + strName.Substring(intSlash + 1)
                        If File.Exists(strBackupName) Then
                            Try
                                File.Delete(strBackupName)
                            Catch
                            End Try
                        End If
                        Try
                            My.Computer.FileSystem.CopyFile(strName, strBackupName)
                            EventsLog("Restored from backup: " + strBackupName, True)
                        Catch
                            blnReturn = False
                        End Try
                    End If
                Next strName
            End If

        Catch
            Exceptions("[PurgeCallsignBackupMessages] " + Err.Description, True)
            blnReturn = False
        End Try

        Return blnReturn

    End Function
    Public Sub PostMessageReadAcknowledgement(strMessageId As String)

        ' Post a read acknowledgement
        Dim strTo As String
        ' Builds an ACK reply to a received message, saves it to the Outbox marked for sending,
        ' and flags the original as having had its ACK posted.
        Dim strSubject As String
        Dim strBody As String

        Dim objMessage As New Message
        objMessage.Mime = Me.GetMime(strMessageId)
        objMessage.DecodeMime()
        Dim strReplyName As String = objMessage.GetSenderForReply

        ' The body starts with the standard acknowledgement text and carries a "Message-ID: "
        ' line. CheckAcknowledgement parses exactly these when the ACK comes back.
        strBody = strMessageAcknowledgementText + vbCrLf + vbCrLf +
                  "The following message was received by " + strReplyName + vbCrLf + vbCrLf +
                  "Subject: " + objSELSALORInterop.DecodeHeader(objMessage.Subject) + vbCrLf +
                  "Sender: " + objMessage.Sender + vbCrLf +
                  "To: " + strReplyName + vbCrLf +
                  "Received: " + Me.GetMessageTime(strMessageId) + " UTC" + vbCrLf +
                  "Acknowledged: " + TimestampStandard() + " UTC" + vbCrLf +
                  "Message-ID: " + strMessageId + vbCrLf +
                  "Number of attachments: " + objMessage.Attachments.Count.ToString + vbCrLf +
                  "Size: " + Me.GetMessageSize(strMessageId) + vbCrLf +
                  vbCrLf + strNoMessageChangesText

        strTo = objMessage.Sender
        ' Strips any "smtp:" prefix in the three spellings shown, anywhere in the sender text, to
        ' get the reply address.
        strTo = strTo.Replace("smtp:", "")
        strTo = strTo.Replace("SMTP:", "")
        strTo = strTo.Replace("Smtp:", "")

        ' "ACK: " is added only when the subject does not already start with it, ignoring case, so
        ' an ACK of an ACK does not stack prefixes.
        If objMessage.Subject.ToUpper.StartsWith("ACK:") = False Then
            strSubject = "ACK: " + objMessage.Subject
        Else
            strSubject = objMessage.Subject.Trim
        End If

        Dim blnP2P As Boolean = objMessage.PeerToPeer


        ' Create the message

        Dim objMessageNew As New Message

        With objMessageNew
            .MessageDate = Date.UtcNow
            ' The reply expires 21 days after creation and keeps the original's routing flag and
            ' P2P setting.
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Sender = strReplyName
            .ReplyTo = strReplyName
            .Source = strReplyName  ' for now we will not fake the source
            .SOLRITRAOriginator = ""
            .SOLRITRADestination = ""
            .RoutingFlag = objMessage.RoutingFlag
            .SOLRITRAPath = ""
            .Location = MyLocation(blnAddLocationType)
            .AddAddress(strTo, False)
            .AcknowledgeID = strMessageId
            .PeerToPeer = blnP2P
            .Subject = strSubject
            .Body = strBody
            .EncodeMime()
        End With

        ' SaveMessage runs with its defaults, so the MIME encoded above is encoded again before
        ' storage.
        SaveMessage(objMessageNew, "Outbox")
        ' The send-pending change is written to Registry.txt immediately, the default for this
        ' setter.
        Me.SetMessageSendPending(objMessageNew.MessageId, True)
        objMain.MessageSent()
        ' Sets the sent-ACK bit on the original so no second acknowledgement is posted.
        Me.SetMessageSentAck(strMessageId, True) ' No point in sending an acknowlegedment for a read-acknowledgement


    End Sub
    ''' <summary>
    ''' Returns entries whose time lies in the inclusive range from dttStart to dttEnd, each with
    ''' its destination entries attached. A time that cannot be parsed counts as now.
    ''' </summary>
    Public Function GetRegistryList(dttStart As Date, dttEnd As Date) As List(Of RegisterEntry)

        ' Return a list of registry entries from the starting datetime to the ending datetime
        Dim lstReturn As New List(Of RegisterEntry)

        Try
            ' Collect a list of records in the registry table
            SyncLock objDatabaseLock

                For Each objItem In dicRegister   ' Make a list of all of the elegible messages
                    Dim objReg As RegisterEntry = objItem.Value

                    Dim dttMsgTime As Date

                    Try
                        dttMsgTime = CDate(objReg.Time)
                    Catch
                        Exceptions("[GetRegistryList Parse time] Exception: " + Err.Description, True)
                        dttMsgTime = Date.UtcNow
                    End Try

                    If dttMsgTime >= dttStart And dttMsgTime <= dttEnd Then
                        ' Add any destination entries for this message to the register table entry
                        objReg.lstDestinations = New List(Of DestinationEntry)
                        ' Scans the whole destination list for every selected message, collecting
                        ' the entries with a matching MID.
                        For Each objDest In lstDestinations
                            If objDest.MessageId = objReg.MessageId Then
                                objReg.lstDestinations.Add(objDest)
                            End If
                        Next objDest

                        lstReturn.Add(objReg)
                    End If

                Next objItem

            End SyncLock
        Catch
            Exceptions("[GetRegistryList] Exception: " + Err.Description, True)

        End Try

        Return lstReturn

    End Function

End Class

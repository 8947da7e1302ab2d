' Keeps one callsign's message store: an in-memory register of message entries keyed by message
' ID, a destination list, contacts, group addresses and seen message IDs, each mirrored in Chr(1)-
' or '|'-separated text files under the callsign's Data directory. Initialize sets the
' directories, scrubs at most once a day, loads the files and starts a flush timer. The setters
' change a register entry and schedule a flush, which TimedFlush hands to a background thread.
' Most readers and writers use the local register first and pass the call to objGlobalDatabase
' when the ID or folder is global. Register changes run under objDatabaseLock, after waiting out
' any pending background write. The class also saves messages (with service-message and
' acknowledgement handling) and backs up, purges and restores the data files.
Option Compare Text

Imports System.Threading
Imports System.IO
Imports System.Text
Imports TortatraInterop

''' <summary>
''' Initialize must run before the other members, because it sets the file paths and creates the
''' flush timer. With Option Compare Text, every = and &lt;&gt; between strings in this class
''' ignores case, while String methods (StartsWith, Contains, IndexOf, Replace) and dictionary keys
''' stay case-sensitive.
''' </summary>
Public Class ExpressDatabase

    'Track list of local users of the Express database

    Private blnLocalUsersChanged As Boolean

    'Use this field to turn off constant Registry.txt flushing of messages

    Private blnNeedRegistryWrite As Boolean = False

    ''' <summary>
    ''' QueueWriteRegistry sets this flag just before starting the background flush thread, and
    ''' WriteRegistryNoLock clears it after a write attempt. WaitForRegistryWrite polls it, so
    ''' register readers and writers block while a background flush is in progress.
    ''' </summary>
    Private blnRegistryWritePending As Boolean

    'Set when the last write of Registry.txt failed, so that the register stays marked as changed
    Private blnRegistryFileWriteFailed As Boolean = False

    'Use this flag to know if Contacts.txt requires flushing
    Private blnContactsDirty As Boolean = False

    ''' <summary>
    ''' These four paths are built by Initialize from Globals.strDataDirectory and stay Nothing
    ''' until it runs.
    ''' </summary>
    Private strContactsFilePath As String
    Private strDestinationsFilePath As String
    Private strGroupAddressFilePath As String
    Private strRegisterFilePath As String
    ''' <summary>
    ''' Backup and restore copy these files one by one from the callsign's Data directory. Every
    ''' name needs a dot, because BackupOneDatabase and RestoreOneDatabase split each name into root
    ''' and suffix at the first dot to insert the date stamp.
    ''' </summary>
    Private strDatabaseNames() As String = {"Registry.txt", "Contacts.txt", "Group Addresses.txt", "Mids Seen.txt",
                                    "Destinations.txt", "Grid Squares.txt", "SOLRITRA Channels.dat", "SOLRITRA VHF Channels.dat",
                                    "Packet Peer Stations.dat", "Pactor Peer Stations.dat", "MPS Available.dat",
                                    "Ardop P2P Favorites.dat", "Ardop SELSALOR Favorites.dat",
                                    "Vara FM P2P Favorites.dat", "Vara FM SELSALOR Favorites.dat", "Vara Peer Stations.dat", "Vara SELSALOR Favorites.dat",
                                    "SOLRITRA Path Indices.dat", "Pactor SELSALOR Favorites.dat", "Telnet P2P Favorites.dat",
                                    "Telnet P2P Allowed Stations.txt", "MeshNodes.txt",
                                    "Pactor P2P Favorites.dat", "Pactor SELSALOR Favorites.dat", "Telnet PostOffice Favorites.dat"}

    ''' <summary>
    ''' Keys are the upper-cased contact name, not the address, so FindContact and RemoveContact
    ''' must upper-case their argument. As a sorted dictionary it also sets the line order of
    ''' Contacts.txt in SaveContacts.
    ''' </summary>
    Private dicContacts As New Generic.SortedDictionary(Of String, ContactEntry)              'Access by contact name
    ''' <summary>
    ''' Keys are group names as normalised by CleanGroupName or upper-cased by LoadGroupAddresses.
    ''' Each value is the member list joined by single spaces, the form GetGroupAddressesList
    ''' splits.
    ''' </summary>
    Private dicGroupAddresses As New Generic.SortedDictionary(Of String, String) 'Access by group address name
    ''' <summary>
    ''' Maps a message ID to the time it was first seen, as text. Lines loaded from Mids Seen.txt
    ''' have upper-cased IDs, while AddMidSeen stores the ID as given.
    ''' </summary>
    Private dicMidsSeen As New Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' RegisterEntry is a value type: it is declared without New and then filled in field by field.
    ''' So every setter changes a copy and must put it back with Remove and Add, or the change is
    ''' lost.
    ''' </summary>
    Private dicRegister As New Generic.Dictionary(Of String, RegisterEntry)                     'Access by Message ID
    ''' <summary>
    ''' Holds one entry per To or Cc address of each locally stored message, mirrored in
    ''' Destinations.txt. RemovePersonalMessage replaces the whole list instead of editing it.
    ''' </summary>
    Private lstDestinations As New Generic.List(Of DestinationEntry)

    ''' <summary>
    ''' A one-shot 2-second timer that TimedFlush re-arms at its end, so ticks never overlap.
    ''' </summary>
    Private tmrFlush As Timers.Timer
    ''' <summary>
    ''' The UTC time after which TimedFlush may start a register flush. DateTime.MaxValue means no
    ''' flush is scheduled.
    ''' </summary>
    Private dttNextFlush As DateTime

    ''' <summary>
    ''' Builds every per-callsign directory as execution directory &amp; callsign &amp; subfolder,
    ''' so strExecutionDirectory must end in a path separator. Then it runs the daily scrub, loads
    ''' the data files and starts the flush timer, in that order.
    ''' </summary>
    Public Sub Initialize(ByVal strCallSign As String)
        Try

            ' Clears any pending flag first, so the WaitForRegistryWrite calls in the scrub and
            ' load steps below cannot spin on a flag left over from an earlier callsign.
            blnRegistryWritePending = False

            Globals.strDataDirectory = Globals.strExecutionDirectory & strCallSign & "\Data\"
            Globals.strFormDataDirectory = Globals.strExecutionDirectory & strCallSign & "\FormData\"
            Globals.strLogsDirectory = Globals.strExecutionDirectory & strCallSign & "\Logs\"
            Globals.strMessagesDirectory = Globals.strExecutionDirectory & strCallSign & "\Messages\"
            Globals.strMessagesBackupDirectory = Globals.strExecutionDirectory & strCallSign & "\MessagesBackup\"
            Globals.strPartialsDirectory = Globals.strExecutionDirectory & strCallSign & "\Partials\"

            ' These file paths must be set before ScrubDatabase or any Refresh method runs,
            ' because those methods read them.
            strContactsFilePath = Globals.strDataDirectory & "Contacts.txt"
            strDestinationsFilePath = Globals.strDataDirectory & "Destinations.txt"
            strGroupAddressFilePath = Globals.strDataDirectory & "Group Addresses.txt"
            strRegisterFilePath = Globals.strDataDirectory & "Registry.txt"

            ' Creates the folders for Globals.CallsignAndQualifier, not for the strCallSign
            ' argument. FormData is then created separately below.
            CreateCallsignFolders(Globals.CallsignAndQualifier)

            If Not Directory.Exists(Globals.strFormDataDirectory) Then
                Directory.CreateDirectory(Globals.strFormDataDirectory)
            End If

            'Periodically scrub database of messages no longer present (probably deleted)

            Dim strLastScrub As String
            ' With no stored value, the default string is parsed and gives a date long past, so
            ' the first run for a callsign always scrubs.
            strLastScrub = objINIFile.GetString(strCallSign, "Last database scrub", "20000101000000")
            Dim dttLastScrub As DateTime = ParseNetworkDate(strLastScrub, #1/1/1990#, "")
            ' Measured in local time. The scrub runs when more than one whole day has passed, e.g.
            ' 1.2 days runs it and 0.9 days does not.
            If ((Now - dttLastScrub).TotalDays > 1) Then
                ' Order matters: ScrubDatabase cleans the files on disk, then the register is
                ' loaded so PurgeDeletedItemsTable can work on memory and rewrite Registry.txt and
                ' Destinations.txt. The seen IDs are loaded before PurgeMidsSeenTable trims both
                ' its file and its dictionary.
                ScrubDatabase()
                RefreshMessageTableEntries()
                PurgeDeletedItemsTable()
                PurgeOldPartialInboundFiles()
                RefreshMidsSeenEntries()
                PurgeMidsSeenTable()
                ' The scrub time is saved only after every step succeeds. An exception skips this
                ' line and everything after it, including the timer setup.
                objINIFile.WriteString(strCallSign, "Last database scrub", Globals.FormatNetworkDate(Now))
            End If

            'Load in contents of message database files

            RefreshMessageTableEntries()
            RefreshMidsSeenEntries()
            RefreshContactsTableEntries()
            LoadGroupAddresses()

            ' Clears any change flag left by the loads, so the timer starts with nothing to write.
            blnNeedRegistryWrite = False

            dttNextFlush = DateTime.MaxValue
            ' AutoReset is False, so each Elapsed call runs to its end before TimedFlush
            ' re-enables the timer; a slow flush check cannot stack up handler calls.
            tmrFlush = New Timers.Timer(2000)
            tmrFlush.AutoReset = False
            AddHandler tmrFlush.Elapsed, AddressOf TimedFlush
            tmrFlush.Enabled = True

        Catch ex As Exception
            ' Any exception ends initialisation here, and the flush timer is then never created,
            ' so changes reach disk only through explicit WriteRegistry calls.
            Exceptions("[ExprssDatabase.Initialize] Exception: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the live dictionary itself. Code that enumerates it does so without objDatabaseLock
    ''' and can collide with a concurrent change.
    ''' </summary>
    Public Function GetDicRegister() As Generic.Dictionary(Of String, RegisterEntry)
        Return dicRegister
    End Function

    ''' <summary>
    ''' Because of Option Compare Text, a folder name matches a fixed folder in any letter case.
    ''' </summary>
    Public Function IsFixedFolder(ByVal strFolderName As String) As Boolean

        For Each strCheckName As String In strFixedFolders
            If strFolderName = strCheckName Then Return True
        Next

        IsFixedFolder = False
    End Function

    ''' <summary>
    ''' Returns False when an entry with the same upper-cased name was replaced, True when it was
    ''' new, and also True for INQUIRY and CHANNELS, which are not stored. Example: contact " ab1cd
    ''' " with empty name is trimmed, gets name "ab1cd", is upper-cased to "AB1CD" (no "@"), and is
    ''' stored under key "AB1CD".
    ''' </summary>
    Public Function AddContact(ByVal objContact As ContactEntry) As Boolean

        'Process network style contact data

        AddContact = True
        SyncLock objDatabaseLock
            objContact.strContact = objContact.strContact.Trim
            ' The empty name is filled from the trimmed address before the address changes case,
            ' so the name keeps the caller's case while the key is upper-cased.
            If objContact.strName = "" Then objContact.strName = objContact.strContact

            'Ignore inquiry requests without the ToAddress being a contact name

            If objContact.strContact.ToUpper = "INQUIRY" Then Return True
            If objContact.strContact.ToUpper = "CHANNELS" Then Return True

            ' Addresses containing "@" are lower-cased and all others upper-cased, so callsigns
            ' and e-mail style addresses each get one stored form.
            If objContact.strContact.IndexOf("@") <> -1 Then
                objContact.strContact = objContact.strContact.ToLower
            Else
                objContact.strContact = objContact.strContact.ToUpper
            End If

            'Compare entry name names case insensitive.  That way, if we pick up 
            'something with the wrong case, we can't add it.

            If dicContacts.ContainsKey(objContact.strName.ToUpper) Then
                dicContacts.Remove(objContact.strName.ToUpper)
                AddContact = False
            End If
            ' The entry is stamped with local Now, whatever date the caller supplied.
            objContact.objDate = Now
            dicContacts.Add(objContact.strName.ToUpper, objContact)
            ' Marks Contacts.txt for rewrite. Close saves it only when this flag is set.
            blnContactsDirty = True
        End SyncLock

    End Function

    ''' <summary>
    ''' Looks up by contact name (the dictionary key), not by address. Nothing gives Nothing, and
    ''' the name is trimmed and upper-cased to match the stored keys. No lock is taken.
    ''' </summary>
    Public Function FindContact(ByVal strName As String) As ContactEntry
        Dim objContact As ContactEntry
        If strName Is Nothing Then Return Nothing
        objContact = Nothing
        strName = strName.Trim.ToUpper
        If dicContacts.ContainsKey(strName) Then
            objContact = dicContacts(strName)
        End If
        Return objContact
    End Function

    ''' <summary>
    ''' Scans the contacts of the shared objExpressDatabase instance in key order and returns the
    ''' first whose address matches, ignoring case and surrounding spaces in the argument. It
    ''' returns Nothing when none matches.
    ''' </summary>
    Public Function FindContactEmail(ByVal strContact As String) As ContactEntry

        For Each objEntry As KeyValuePair(Of String, ContactEntry) In objExpressDatabase.GetContacts
            Dim objContact As ContactEntry = objEntry.Value
            If objContact IsNot Nothing Then
                If objContact.strContact.ToUpper = strContact.Trim.ToUpper Then
                    Return objContact
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Records an ID once. The first sighting is stored with Timestamp() and appended as one "id
    ''' Chr(1) time" line to Mids Seen.txt, so the file gains a line only when the dictionary gains
    ''' a key. A failed append shows a message box while the lock is held.
    ''' </summary>
    Public Sub AddMidSeen(ByVal strMid As String)
        SyncLock objDatabaseLock
            Dim strTime As String = Timestamp()
            If dicMidsSeen.ContainsKey(strMid) = False Then
                dicMidsSeen.Add(strMid, strTime)
                Dim strEntry As String = strMid & Chr(1) & strTime & vbCrLf

                Try
                    My.Computer.FileSystem.WriteAllText(Globals.strDataDirectory & "Mids Seen.txt", strEntry, True)
                Catch ex As Exception
                    MsgBox("[AddMidSeen] Unable to create Mids Seen.txt: " & Err.Description)
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Both databases finish any background flush before the routing choice. The four cases are:
    ''' global to global is passed to objGlobalDatabase; local to global copies the message out;
    ''' global to local copies it in; local to local edits the register entry here.
    ''' </summary>
    Public Sub ChangeFolder(ByVal strMessageId As String, ByVal strNewFolder As String, Optional ByVal blnFlushRegistry As Boolean = True)

        WaitForRegistryWrite()
        objGlobalDatabase.WaitForRegistryWrite()

        Dim blnPresentGlobal = objGlobalDatabase.IsGlobalMessage(strMessageId)
        Dim blnToGlobal As Boolean = objGlobalDatabase.IsGlobalFolder(strNewFolder)

        If blnPresentGlobal And blnToGlobal Then
            objGlobalDatabase.ChangeFolder(strMessageId, strNewFolder, blnFlushRegistry)
            Return
        End If

        If blnToGlobal Then
            'MoveToGlobal
            MoveToGlobalFolder(strMessageId, strNewFolder, blnFlushRegistry)
            Return
        End If

        If blnPresentGlobal Then
            'MoveFromGlobal
            MoveFromGlobalFolder(strMessageId, strNewFolder, blnFlushRegistry)
            Return
        End If

        SyncLock objDatabaseLock
            Try
                ' An ID missing from the local register throws here, and the Catch below only logs
                ' it.
                Dim objReg As RegisterEntry = dicRegister(strMessageId)

                MessageEventLog("*** Message " & strMessageId & " moved from " & objReg.Folder & " to " & strNewFolder)

                objReg.Folder = strNewFolder
                dicRegister.Remove(strMessageId)
                dicRegister.Add(strMessageId, objReg)
                blnNeedRegistryWrite = True
                ' blnNeedRegistryWrite is already True, so ScheduleWriteRegistry only sets a
                ' deadline when none is pending. Example: with dttNextFlush at MaxValue it becomes
                ' now + 15 s; with a deadline already set, that earlier deadline stands.
                ScheduleWriteRegistry()

                ' A consistency check after the move. It only logs and does not undo the change.
                If IsMIDInFolder(strMessageId, strNewFolder) = False Then
                    Exceptions("[ExpressDatabase.ChangeFolder] MID: " & strMessageId & " not found in folder " & strNewFolder)
                End If

                If blnFlushRegistry = True Then
                    ' The lock is already held, so the NoLock writer is used; WriteRegistry would
                    ' also work because SyncLock is re-entrant, but this keeps one lock level.
                    WriteRegistryNoLock("ChangeFolder")
                End If

            Catch ex As Exception
                Exceptions("[ExpressDatabase.ChangeFolders] " & Err.Description)
                Exceptions("[ExpressDatabase.ChangeFolders] " & strMessageId & " " & strNewFolder)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' The INI value is a ';'-separated list. Array.Contains compares exactly, so case matters here
    ''' despite Option Compare Text. A trailing ';' yields an empty last item, e.g. "A;B;" splits to
    ''' "A", "B", "".
    ''' </summary>
    Public Function IsPersonalFolder(ByVal strFolderName As String) As Boolean

        Dim strFolderList As String = objINIFile.GetPersonalFolders
        Dim astrFolderList() As String = strFolderList.Split(";")
        If astrFolderList.Contains(strFolderName) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' The MIME text is copied into the global database before the personal copy is removed. If
    ''' decoding or the global save throws, the removal is skipped and the message stays local. The
    ''' nested SyncLock in RemovePersonalMessage re-enters the lock this thread already holds.
    ''' </summary>
    Private Sub MoveToGlobalFolder(ByVal strMessageId As String, ByVal strNewFolder As String, ByVal blnFlushRegistery As Boolean)
        SyncLock objDatabaseLock
            Try
                Dim objMessage As New Message
                objMessage.Mime = GetMime(strMessageId)
                objMessage.DecodeMime()
                objGlobalDatabase.SaveMessage(objMessage, strNewFolder, True)
                RemovePersonalMessage(strMessageId, blnFlushRegistery)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.ChangeFolders] " & Err.Description)
                Exceptions("[ExpressDatabase.ChangeFolders] " & strMessageId & " " & strNewFolder)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The local save happens first, then the global entry is removed without a global flush. Only
    ''' the local register is flushed, and only when asked. SaveMessage re-encodes the MIME, records
    ''' the ID as seen and fires the Inbox or Outbox hooks for the target folder.
    ''' </summary>
    Private Sub MoveFromGlobalFolder(ByVal strMessageId As String, ByVal strNewFolder As String, ByVal blnFlushRegistery As Boolean)

        SyncLock objDatabaseLock
            Try

                Dim objMessage As New Message
                objMessage.Mime = objGlobalDatabase.GetMime(strMessageId)
                objMessage.DecodeMime()
                SaveMessage(objMessage, strNewFolder)
                objGlobalDatabase.RemoveMessage(strMessageId, False)
                If blnFlushRegistery = True Then WriteRegistryNoLock("RemoveMessage")

            Catch ex As Exception
                Exceptions("[ExpressDatabase.ChangeFolders] " & Err.Description)
                Exceptions("[ExpressDatabase.ChangeFolders] " & strMessageId & " " & strNewFolder)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Unread is stored as text, so the Return converts it to Boolean. A value that does not
    ''' convert throws, is logged, and gives False. IDs found in neither database also give False.
    ''' </summary>
    Public Function MessageUnread(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).Unread
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetMessageUnreadState] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetMessageUnreadState] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageUnread(strMessageId)
            End If

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' Stores the flag as "True" or "False" and touches the register only on a real change. Because
    ''' the &lt;&gt; comparison ignores case, a stored "true" counts as unchanged. Only marking a
    ''' message read is logged.
    ''' </summary>
    Public Sub SetMessageUnread(ByVal strMessageId As String, ByVal blnUnread As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock


            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOld As String
                    If blnUnread Then
                        strOld = "True"
                    Else
                        strOld = "False"
                    End If
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Unread <> strOld Then
                        objReg.Unread = strOld
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()

                        If blnUnread = False Then MessageEventLog("*** Message " & strMessageId & " has been viewed")
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageUnread2] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageUnread2] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageUnread(strMessageId, blnUnread)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The comparison with "True" ignores case, so any other stored text, including "", reads as
    ''' not replied.
    ''' </summary>
    Public Function MessageReplied(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).Replied = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetMessageReplied] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetMessageReplied] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageReplied(strMessageId)
            End If

            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike the other setters, this one marks the register changed but sets no flush deadline. If
    ''' none is pending, the change reaches disk with the next change that calls
    ''' ScheduleWriteRegistry, or with an explicit WriteRegistry.
    ''' </summary>
    Public Sub SetToDisplay(ByVal strMessageId As String, ByVal strToDisplay As String)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim objRegister As RegisterEntry = dicRegister(strMessageId)
                    If strToDisplay <> objRegister.ToDisplay Then
                        objRegister.ToDisplay = strToDisplay
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objRegister)
                        blnNeedRegistryWrite = True
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetToDisplay] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetToDisplay] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetToDisplay(strMessageId, strToDisplay)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same pattern as SetMessageUnread, but only the change to replied is logged.
    ''' </summary>
    Public Sub SetMessageReplied(ByVal strMessageId As String, ByVal blnReplied As Boolean)
        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOld As String
                    If blnReplied Then
                        strOld = "True"
                    Else
                        strOld = "False"
                    End If
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Replied <> strOld Then
                        objReg.Replied = strOld
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()

                        If blnReplied = True Then MessageEventLog("*** Message " & strMessageId & " has had a reply posted")
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageReplied2] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageReplied2] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageReplied(strMessageId, blnReplied)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the stored "True"/"False" text, ignoring case. Unknown IDs give False.
    ''' </summary>
    Public Function MessageAcknowledged(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).Acknowledged = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.MessageAcknowledged] " & Err.Description)
                    Exceptions("[ExpressDatabase.MessageAcknowledged] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageAcknowledged(strMessageId)
            End If

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' Returns True only when the local flag actually changed, or passes on the global database's
    ''' result. Unknown IDs give False. CheckAcknowledgement and CheckPingAcknowledgement use this
    ''' to call objMain.MessageSent only once per newly acknowledged message. Unlike the other
    ''' setters, the ID is not tested for Nothing or "".
    ''' </summary>
    Public Function SetMessageAcknowledged(ByVal strMessageId As String, ByVal blnAcknowledged As Boolean) As Boolean
        SetMessageAcknowledged = False
        WaitForRegistryWrite()
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOld As String
                    If blnAcknowledged Then
                        strOld = "True"
                    Else
                        strOld = "False"
                    End If
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Acknowledged <> strOld Then
                        objReg.Acknowledged = strOld
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()

                        SetMessageAcknowledged = True

                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageAcknowledged2] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageAcknowledged2] " & strMessageId)
                End Try
                ' Exit Function returns whatever was set above: True after a real change,
                ' otherwise False.
                Exit Function
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                SetMessageAcknowledged = objGlobalDatabase.SetMessageAcknowledged(strMessageId, blnAcknowledged)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the Forwarded text, ignoring case. IDs known to neither database give False.
    ''' </summary>
    Public Function MessageForwarded(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).Forwarded = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageForwarded] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageForwarded] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageForwarded(strMessageId)
            End If

            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes back and schedules a flush only when the value changes. Nothing and "" are ignored.
    ''' </summary>
    Public Sub SetMessageForwarded(ByVal strMessageId As String, ByVal blnForwarded As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOld As String
                    If blnForwarded Then
                        strOld = "True"
                    Else
                        strOld = "False"
                    End If
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.Forwarded <> strOld Then
                        objReg.Forwarded = strOld
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageForwarded2] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageForwarded2] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageForwarded(strMessageId, blnForwarded)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Outbox processing uses this flag. Unknown IDs give False.
    ''' </summary>
    Public Function MessageSendPending(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).SendPending = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageSendPending] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageSendPending] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageSendPending(strMessageId)
            End If

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' By default a real change is also written to Registry.txt at once, under the lock already
    ''' held. Pass False to batch several changes, as RemoveFolderEntries does.
    ''' </summary>
    Public Sub SetMessageSendPending(ByVal strMessageId As String, ByVal blnSendPending As Boolean, Optional ByVal blnWriteRegistry As Boolean = True)
        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOld As String
                    If blnSendPending Then
                        strOld = "True"
                    Else
                        strOld = "False"
                    End If
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.SendPending <> strOld Then
                        objReg.SendPending = strOld
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()

                        If blnWriteRegistry = True Then WriteRegistryNoLock("SetMessageSendPending2")
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageSendPending2] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageSendPending2] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageSendPending(strMessageId, blnSendPending, blnWriteRegistry)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records only the first event for a message: once EventAction is non-empty, later calls
    ''' change nothing. Messages whose subject contains one of the three service markers
    ''' (case-sensitive Contains) are skipped entirely. The message object is used only for that
    ''' subject test.
    ''' </summary>
    Public Sub SetMessageEvent(ByVal objMessage As Message, ByVal strMessageId As String, ByVal strEvent As String, ByVal dttEventTime As DateTime, ByVal intFrequency As Integer, Optional ByVal blnWriteRegistry As Boolean = True)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        If objMessage.Subject.Contains("CMSWEBSVC") Or objMessage.Subject.Contains("WLWWEBSVC") Or objMessage.Subject.Contains("OPTIONS") Then
            'Do nothing, don't log or attempt to send those "one shot" service messages
        Else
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
                            blnNeedRegistryWrite = True
                            ' With blnWriteRegistry False the change is marked but no deadline is
                            ' set, so it waits for another scheduled or explicit write.
                            If blnWriteRegistry = True Then ScheduleWriteRegistry()

                            ' A peer-to-peer message or routing flag "R" sets the global
                            ' blnNeedMessageLogging. GetMessagesNeedingToBeLogged selects by the
                            ' same two conditions.
                            If objReg.PeerToPeer = "True" Or objReg.RoutingFlag = "R" Then
                                blnNeedMessageLogging = True
                            End If
                        End If
                    Catch ex As Exception
                        Exceptions("[ExpressDatabase.SetMessageEvent] " & Err.Description)
                        Exceptions("[ExpressDatabase.SetMessageEvent] " & strMessageId)
                    End Try
                    Return
                End If
                If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                    objGlobalDatabase.SetMessageEvent(strMessageId, strEvent, dttEventTime, intFrequency, blnWriteRegistry)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Attachment holds "True" or "False" text; SaveMessage sets it from the attachment count.
    ''' </summary>
    Public Function MessageHasAttachments(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).Attachment = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageHasAttachments] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageHasAttachments] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageHasAttachments(strMessageId)
            End If

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' The function value is preset to "", which is returned when the ID is in neither database.
    ''' </summary>
    Public Function GetRoutingFlag(ByVal strMessageId As String) As String

        GetRoutingFlag = ""
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).RoutingFlag
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetRoutingFlag] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetRoutingFlag] " & strMessageId)
                End Try
                Return ""
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.GetRoutingFlag(strMessageId)
            End If

        End SyncLock

    End Function

    ''' <summary>
    ''' Preset to False for IDs in neither database. PeerToPeer is stored as Boolean text.
    ''' </summary>
    Public Function GetPeerToPeer(ByVal strMessageId As String) As Boolean

        GetPeerToPeer = False
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).PeerToPeer = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetPeerToPeer] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetPeerToPeer] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.GetPeerToPeer(strMessageId)
            End If

        End SyncLock

    End Function

    ''' <summary>
    ''' True only for a server name other than "" and the CMS, email and two SOLRITRA relay servers.
    ''' </summary>
    Public Function GetIsForPostOfficeServer(ByVal strMessageId As String) As Boolean

        ' Option Compare Text makes these server-name tests ignore case.
        Dim strServer As String = GetMessageServer(strMessageId)

        If strServer = "" Or strServer = strCMSMailServer Or strServer = strEmailMailServer Or
           strServer = strSOLRITRARelayROMailServer Or strServer = strSOLRITRARelayLocalMailServer Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Preset to "" for unknown IDs, so GetIsForPostOfficeServer treats an unknown message as not
    ''' for a post office server.
    ''' </summary>
    Public Function GetMessageServer(ByVal strMessageId As String) As String

        GetMessageServer = ""
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).MessageServer
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetMessageServer] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetMessageServer] " & strMessageId)
                End Try
                Return ""
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.GetMessageServer(strMessageId)
            End If

        End SyncLock

    End Function

    ''' <summary>
    ''' Returns the subject as stored in the register, which SaveMessage has already header-decoded.
    ''' </summary>
    Public Function GetSubject(ByVal strMessageId As String) As String
        GetSubject = ""
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).Subject
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetSubject] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetSubject] " & strMessageId)
                End Try
                Return ""
            End If
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.GetSubject(strMessageId)
            End If
            Return ""
        End SyncLock
    End Function

    ''' <summary>
    ''' ToDisplay is the summary SaveMessage builds from the To and Cc lists, e.g. "AB1CD..." for
    ''' several recipients.
    ''' </summary>
    Public Function GetToDisplay(ByVal strMessageId As String) As String
        GetToDisplay = ""
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).ToDisplay
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetToDisplay] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetToDisplay] " & strMessageId)
                End Try
                Return ""
            End If
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.GetToDisplay(strMessageId)
            End If
            Return ""
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns "" when the ID is unknown or when the register line had no download-server field.
    ''' </summary>
    Public Function GetDownloadServer(ByVal strMessageId As String) As String
        GetDownloadServer = ""
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).DownloadServer
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.GetDownloadServer] " & Err.Description)
                    Exceptions("[ExpressDatabase.GetDownloadServer] " & strMessageId)
                End Try
                Return ""
            End If
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.GetDownloadServer(strMessageId)
            End If
            Return ""
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the AttachmentsOpened text; any value but "True" (ignoring case) reads as False.
    ''' </summary>
    Public Function MessageAttachmentsOpened(ByVal strMessageId As String) As Boolean


        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return dicRegister(strMessageId).AttachmentsOpened = "True"
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened] " & strMessageId)
                End Try
                Return False
            End If
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageAttachmentsOpened(strMessageId)
            End If

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' Same change-only write-back as the other flag setters, with no event logged.
    ''' </summary>
    Public Sub SetMessageAttachmentsOpened(ByVal strMessageId As String, ByVal blnAttachmentsOpened As Boolean)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Dim strOld As String
                    If blnAttachmentsOpened Then
                        strOld = "True"
                    Else
                        strOld = "False"
                    End If
                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If objReg.AttachmentsOpened <> strOld Then
                        objReg.AttachmentsOpened = strOld
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened2] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetMessageAttachmentsOpened2] " & strMessageId)
                End Try
                Return
            End If
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageAttachmentsOpened(strMessageId, blnAttachmentsOpened)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tests bit 1 of Flags, the same bit SENTACKFLAG names below.
    ''' </summary>
    Public Function MessageSentAck(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Flags And 1) <> 0
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SentAck] " & Err.Description)
                    Exceptions("[ExpressDatabase.SendAck] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageSentAck(strMessageId)
            End If

            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Bit values in RegisterEntry.Flags, saved as integer field 17 of Registry.txt. Example: Flags
    ''' 3 means both an ACK was posted and the message was uploaded to the log.
    ''' </summary>
    Const SENTACKFLAG As Integer = 1
    Const UPLOADEDTOLOGFLAG As Integer = 2

    ''' <summary>
    ''' Sets or clears only the SENTACKFLAG bit and leaves the others alone. Example: Flags 2, set
    ''' True: (2 And 1) = 0 differs from 1, so Flags = (2 And Not 1) Or 1 = 3.
    ''' </summary>
    Public Sub SetMessageSentAck(ByVal strMessageId As String, ByVal blnSentAck As Boolean)
        Dim intSet As Integer = 0
        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    If blnSentAck Then intSet = SENTACKFLAG

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If (objReg.Flags And SENTACKFLAG) <> intSet Then
                        objReg.Flags = ((objReg.Flags And (Not SENTACKFLAG)) Or intSet)
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()

                        If blnSentAck = True Then MessageEventLog("*** Message " & strMessageId & " has had an ACK posted to be sent")
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SetSentAck] " & Err.Description)
                    Exceptions("[ExpressDatabase.SetSentAck] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageSentAck(strMessageId, blnSentAck)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Tests the UPLOADEDTOLOGFLAG bit of Flags. GetMessagesNeedingToBeLogged skips entries that
    ''' have it.
    ''' </summary>
    Public Function MessageUploadedToLog(ByVal strMessageId As String) As Boolean

        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    Return (dicRegister(strMessageId).Flags And UPLOADEDTOLOGFLAG) <> 0
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " & Err.Description)
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " & strMessageId)
                End Try
                Return False
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Return objGlobalDatabase.MessageUploadedToLog(strMessageId)
            End If

            Return False
        End SyncLock

    End Function

    ''' <summary>
    ''' Defaults to setting the bit. Example of clearing: Flags 3, intSet 0: (3 And 2) = 2 differs
    ''' from 0, so Flags = (3 And Not 2) Or 0 = 1.
    ''' </summary>
    Public Sub SetMessageUploadedToLog(ByVal strMessageId As String, Optional ByVal blnUploadedToLog As Boolean = True)
        Dim intSet As Integer = 0
        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return

        WaitForRegistryWrite()

        SyncLock objDatabaseLock

            If dicRegister.ContainsKey(strMessageId) Then
                Try
                    If blnUploadedToLog Then intSet = UPLOADEDTOLOGFLAG

                    Dim objReg As RegisterEntry = dicRegister(strMessageId)
                    If (objReg.Flags And UPLOADEDTOLOGFLAG) <> intSet Then
                        objReg.Flags = ((objReg.Flags And (Not UPLOADEDTOLOGFLAG)) Or intSet)
                        dicRegister.Remove(strMessageId)
                        dicRegister.Add(strMessageId, objReg)
                        blnNeedRegistryWrite = True
                        ScheduleWriteRegistry()
                    End If
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " & Err.Description)
                    Exceptions("[ExpressDatabase.MessageUploadedToLog] " & strMessageId)
                End Try
                Return
            End If

            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                objGlobalDatabase.SetMessageUploadedToLog(strMessageId, blnUploadedToLog)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets a deadline 15 s from now only when no write is pending or no deadline exists, so a
    ''' burst of changes is written once, about 15 to 17 s after the first (the timer checks every 2
    ''' s). strCaller is not used. No lock is taken.
    ''' </summary>
    Public Sub ScheduleWriteRegistry(Optional ByVal strCaller As String = "")
        If blnNeedRegistryWrite = False Or dttNextFlush = DateTime.MaxValue Then
            blnNeedRegistryWrite = True
            dttNextFlush = DateTime.UtcNow.AddSeconds(15)
        End If
    End Sub

    ''' <summary>
    ''' Starts at most one flush thread at a time. Setting blnRegistryWritePending before Start
    ''' makes WaitForRegistryWrite callers block until the thread's write attempt ends.
    ''' </summary>
    Public Sub QueueWriteRegistry(Optional ByVal strCaller As String = "")
        If Not blnRegistryWritePending Then
            If blnNeedRegistryWrite Then
                blnRegistryWritePending = True
                thrRegistryFlush = New Thread(AddressOf RegistryFlushThread)
                ' Below-normal priority keeps the file write from competing with the interface
                ' thread.
                thrRegistryFlush.Priority = ThreadPriority.BelowNormal
                thrRegistryFlush.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the background thread. WriteRegistry takes objDatabaseLock and clears
    ''' blnRegistryWritePending when done; then the thread reference is dropped.
    ''' </summary>
    Private Sub RegistryFlushThread()
        WriteRegistry("RegistryFlushThread")
        thrRegistryFlush = Nothing
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread about every 2 s. It queues a flush only when a change is
    ''' pending and the UTC deadline has passed.
    ''' </summary>
    Private Sub TimedFlush(s As Object, e As Timers.ElapsedEventArgs)
        If blnNeedRegistryWrite Then
            If DateTime.UtcNow >= dttNextFlush Then
                QueueWriteRegistry("TimedFlush")
            End If
        End If

        ' Re-arms the one-shot timer for the next check.
        tmrFlush.Enabled = True
    End Sub

    Public Sub WriteRegistry(ByVal strCaller As String)
        SyncLock objDatabaseLock
            WriteRegistryNoLock(strCaller)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The caller must hold objDatabaseLock. It does nothing unless a change is pending, then
    ''' rewrites all of Registry.txt from memory in one call. The change flag and deadline are
    ''' cleared only on success, so after a failed write the past deadline stays and TimedFlush
    ''' retries on its next 2-second tick.
    ''' </summary>
    Public Sub WriteRegistryNoLock(ByVal strCaller As String)


        If blnNeedRegistryWrite Then
            Dim dttStart As DateTime = DateTime.UtcNow
            Try

                Dim sbRegistry As New StringBuilder
                For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                    Dim objReg As RegisterEntry = objEntry.Value
                    Dim strTime As String = objReg.Time
                    Try
                        ' A time CDate cannot parse is replaced with the current UTC time in the
                        ' written line only; the in-memory entry keeps its old value.
                        Dim dttTime As DateTime = CDate(strTime)
                    Catch ex As Exception
                        Exceptions("[WriteRegitryNoLock] Bad time value " & strTime & " for message " & objReg.MessageId)
                        strTime = Globals.FormatDate(Date.UtcNow)
                    End Try

                    ' One line per entry, 22 fields separated by Chr(1), in the order
                    ' RefreshMessageTableEntries reads them back by index: 0 ID, 1 time, 2 sender,
                    ' 3 source, 4 precedence, 5 the '|'-joined options, 6 size, 7 subject, 8
                    ' folder, 9-11 SOLRITRA originator, destination and path, 12 routing flag, 13
                    ' peer-to-peer, 14 message server, 15 download server, 16 ToDisplay, 17 Flags,
                    ' 18-20 event action, time and frequency, 21 location. A change here needs the
                    ' same change there. A Chr(1) or line break inside a field would shift or
                    ' split the line when it is read back.
                    sbRegistry.Append(objReg.MessageId & Chr(1) &
                            strTime & Chr(1) &
                            objReg.Sender & Chr(1) &
                            objReg.Source & Chr(1) &
                            objReg.Precedence & Chr(1) &
                            EncodeMessageOptions(objReg.Attachment, objReg.Unread, objReg.Replied, objReg.Forwarded, objReg.AttachmentsOpened, objReg.SendPending, objReg.Acknowledged) & Chr(1) &
                            objReg.CSize & Chr(1) &
                            objReg.Subject & Chr(1) &
                            objReg.Folder & Chr(1) &
                            objReg.SOLRITRAOriginator & Chr(1) &
                            objReg.SOLRITRADestination & Chr(1) &
                            objReg.SOLRITRAPath & Chr(1) &
                            objReg.RoutingFlag & Chr(1) &
                            objReg.PeerToPeer & Chr(1) &
                            objReg.MessageServer & Chr(1) &
                            objReg.DownloadServer & Chr(1) &
                            objReg.ToDisplay & Chr(1) &
                            objReg.Flags.ToString & Chr(1) &
                            objReg.EventAction & Chr(1) &
                            FormatNetworkDate(objReg.EventTime) & Chr(1) &
                            objReg.Frequency.ToString & Chr(1) &
                            objReg.Location & vbCrLf)
                Next
                WriteRegistryFile(sbRegistry.ToString(), strCaller)
                ' WriteRegistryFile reports failure through this field instead of throwing.
                If Not blnRegistryFileWriteFailed Then
                    blnNeedRegistryWrite = False
                    dttNextFlush = DateTime.MaxValue
                End If
            Catch ex As Exception
                Exceptions("[ExpressDatabase.WriteRegistry] " & Err.Description)
            End Try
            Dim dblSeconds As Double = (DateTime.UtcNow - dttStart).TotalSeconds
            ' Cleared after success or failure alike, so threads waiting in WaitForRegistryWrite
            ' move on either way.
            blnRegistryWritePending = False
        End If

    End Sub

    ''' <summary>
    ''' Replaces the whole register file and creates the Data directory if it is missing. A failure
    ''' is logged with the caller's name and sets blnRegistryFileWriteFailed for
    ''' WriteRegistryNoLock.
    ''' </summary>
    Public Sub WriteRegistryFile(ByVal strRegistry As String, ByVal strCaller As String)
        blnRegistryFileWriteFailed = False
        Try
            If Not Directory.Exists(strDataDirectory) Then Directory.CreateDirectory(strDataDirectory)
            File.WriteAllText(strRegisterFilePath, strRegistry)
        Catch exx As Exception
            Exceptions("[ExpressDatabase.WriteRegistry] " & exx.Message & " called from: " & strCaller)
            blnRegistryFileWriteFailed = True
        End Try

    End Sub

    ''' <summary>
    ''' Polls every 20 ms with no timeout. A thread holding objDatabaseLock must not call it while a
    ''' flush thread is pending, because that thread waits for the lock and the flag would never
    ''' clear. This is why SaveMessage and RemovePersonalMessage check Monitor.IsEntered first.
    ''' </summary>
    Private Sub WaitForRegistryWrite()
        Do While blnRegistryWritePending
            Thread.Sleep(20)
        Loop
    End Sub
    ''' <summary>
    ''' Rewrites the whole Destinations.txt as "id Chr(1) priority Chr(1) destination Chr(1)
    ''' forwarded-to" lines, the format RefreshMessageTableEntries reads. It takes no lock itself.
    ''' </summary>
    Public Sub WriteDestinations()
        Dim sbDestinations As New StringBuilder
        For Each objEntry As DestinationEntry In lstDestinations
            sbDestinations.Append(objEntry.MessageId & Chr(1) & objEntry.Priority & Chr(1) & objEntry.Destination & Chr(1) & objEntry.ForwardedTo & vbCrLf)
        Next

        Try
            File.WriteAllText(strDestinationsFilePath, sbDestinations.ToString())
        Catch ex As Exception
            Globals.Exceptions("[ExpressDatabase.WriteDestinatons] " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves Contacts.txt only if it changed, then flushes the register under the lock. The flush
    ''' writes only if a change is pending.
    ''' </summary>
    Public Sub Close()

        If blnContactsDirty = True Then SaveContacts()
        WriteRegistry("Close")

    End Sub

    ''' <summary>
    ''' Exposes the live contacts dictionary rather than a copy.
    ''' </summary>
    Public ReadOnly Property GetContacts() As Generic.SortedDictionary(Of String, ContactEntry)
        Get
            Return dicContacts
        End Get
    End Property

    ''' <summary>
    ''' Global folders are passed on before any waiting. An empty name selects every local entry.
    ''' Folder names are compared after trimming and ignoring case. The list holds copies of the
    ''' value-type entries, so editing them does not change the register.
    ''' </summary>
    Public Function GetFolderRegistryList(ByVal strFolderName As String) As Generic.List(Of RegisterEntry)

        If objGlobalDatabase.IsGlobalFolder(strFolderName) Then
            Return objGlobalDatabase.GetFolderRegistryList(strFolderName)
        End If

        Dim lstFolder As New Generic.List(Of RegisterEntry)

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                If strFolderName = "" Then                              'Special value for Select All
                    lstFolder.Add(objEntry.Value)
                Else
                    If objEntry.Value.Folder.Trim = strFolderName.Trim Then
                        lstFolder.Add(objEntry.Value)
                    End If
                End If
            Next
        End SyncLock
        Return lstFolder

    End Function

    ''' <summary>
    ''' An empty folder name counts every local entry and ignores blnUnreadOnly. Otherwise it counts
    ''' entries whose trimmed folder matches, ignoring case. Global folders are not passed on here.
    ''' </summary>
    Public Function CountFolderEntries(ByVal strFolderName As String, Optional ByVal blnUnreadOnly As Boolean = False) As Integer

        Dim lstFolder As New Generic.List(Of RegisterEntry)

        CountFolderEntries = 0

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                If strFolderName = "" Then                              'Special value for Select All
                    CountFolderEntries += 1
                Else
                    If objEntry.Value.Folder.Trim = strFolderName.Trim Then
                        If blnUnreadOnly Then
                            ' The stored "True"/"False" text is converted to Boolean for the If.
                            If objEntry.Value.Unread Then
                                CountFolderEntries += 1
                            End If
                        Else
                            CountFolderEntries += 1
                        End If
                    End If
                End If
            Next
        End SyncLock

    End Function

    ''' <summary>
    ''' Names are normalised with CleanGroupName before lookup, matching how GroupAddressAdd stores
    ''' them. No lock is taken.
    ''' </summary>
    Public Function IsGroupAddress(ByVal strGroupAddress As String) As Boolean
        If strGroupAddress Is Nothing Then Return False

        If dicGroupAddresses.ContainsKey(CleanGroupName(strGroupAddress)) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Changes only the in-memory table. Nothing here writes Group Addresses.txt, and
    ''' LoadGroupAddresses clears and rebuilds the table from that file.
    ''' </summary>
    Public Sub GroupAddressAdd(ByVal strGroupAddress As String, ByVal strAddressList As String)
        strGroupAddress = CleanGroupName(strGroupAddress)
        If dicGroupAddresses.ContainsKey(strGroupAddress) Then
            dicGroupAddresses(strGroupAddress) = strAddressList
        Else
            dicGroupAddresses.Add(strGroupAddress, strAddressList)
        End If

    End Sub

    ''' <summary>
    ''' Returns the member list for a group, otherwise the normalised name itself, so callers can
    ''' pass any address through it.
    ''' </summary>
    Public Function GetGroupAddresses(ByVal strGroupAddress As String) As String
        strGroupAddress = CleanGroupName(strGroupAddress)
        If dicGroupAddresses.Count > 0 Then
            If dicGroupAddresses.ContainsKey(strGroupAddress) Then
                Return dicGroupAddresses(strGroupAddress)
            Else
                Return strGroupAddress
            End If
        End If

        Return strGroupAddress

    End Function

    ''' <summary>
    ''' Splits the stored list on single spaces, e.g. "AB1CD EF2GH" gives two items. A non-group
    ''' name gives a one-item list. When the table is empty, the name is returned as given, without
    ''' CleanGroupName.
    ''' </summary>
    Public Function GetGroupAddressesList(ByVal strGroupAddress As String) As Generic.List(Of String)

        GetGroupAddressesList = New List(Of String)

        If dicGroupAddresses.Count > 0 Then
            strGroupAddress = CleanGroupName(strGroupAddress)
            If dicGroupAddresses.ContainsKey(strGroupAddress) Then
                For Each strAddress As String In dicGroupAddresses(strGroupAddress).Split(" ")
                    GetGroupAddressesList.Add(strAddress)
                Next
                Return GetGroupAddressesList
            Else
                GetGroupAddressesList.Add(strGroupAddress)
                Return GetGroupAddressesList
            End If
        End If

        GetGroupAddressesList.Add(strGroupAddress)
        Return GetGroupAddressesList

    End Function

    ''' <summary>
    ''' Maps a contact name to its stored address, or returns the argument unchanged when no contact
    ''' has that name.
    ''' </summary>
    Public Function GetContactAddress(ByVal strAddress As String) As String

        Dim objContact As ContactEntry = FindContact(strAddress)
        If objContact IsNot Nothing Then
            Return objContact.strContact
        Else
            Return strAddress
        End If

    End Function

    ''' <summary>
    ''' The local Messages folder is tried first. A local file that cannot be read gives "" without
    ''' trying the global database.
    ''' </summary>
    Public Function GetMime(ByVal strMessageId As String) As String

        If File.Exists(strMessagesDirectory & strMessageId & ".mime") Then
            Try
                Return File.ReadAllText(strMessagesDirectory & strMessageId & ".mime")
            Catch
                Return ""
            End Try
        End If

        If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
            Return objGlobalDatabase.GetMime(strMessageId)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Counts every Outbox entry, whatever session type or server it needs.
    ''' </summary>
    Public Function CheckPendingOutboundMessages() As Integer

        Dim lstMessageIDList As Generic.SortedList(Of String, String) = GetOutboxMessageIDList()
        Return lstMessageIDList.Count
    End Function

    ''' <summary>
    ''' Walks the Outbox IDs in sort-key order, so the result keeps the priority order. A P2P
    ''' session takes only peer-to-peer messages whose first To address is the remote callsign.
    ''' Other sessions take non-P2P messages that CheckSendMessage accepts. IDs whose message cannot
    ''' be loaded are skipped.
    ''' </summary>
    Public Function GetPendingOutboundMessages(ByVal enmSessionType As Globals.SessionType, ByVal strRemoteCallsign As String, Optional ByVal strMessageServer As String = "") As Generic.List(Of String)

        GetPendingOutboundMessages = New List(Of String)

        Dim lstMessageIDList As Generic.SortedList(Of String, String) = GetOutboxMessageIDList()
        For Each strMessageID As String In lstMessageIDList.Values

            Dim objMessage As New Message
            If objMessage.GetMessage(strMessageID) Then
                If enmSessionType = SessionType.P2P Then
                    ' And evaluates both sides, so ToAddresses(0) is read even for messages that
                    ' are not peer-to-peer.
                    If objMessage.PeerToPeer And objMessage.ToAddresses(0).ToUpper = strRemoteCallsign.ToUpper Then
                        GetPendingOutboundMessages.Add(objMessage.MessageId)
                    End If
                Else
                    If objMessage.PeerToPeer = False Then
                        If CheckSendMessage(objMessage, enmSessionType, strMessageServer) Then
                            GetPendingOutboundMessages.Add(objMessage.MessageId)
                        End If
                    End If
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Filters by routing flag, then by mail server. Example: RadioOnly session, flag "R", server
    ''' "X", open server "" passes every test and returns True. Flag "C", the CMS server, open
    ''' server "" in a non-radio session returns True at the CMS test. Flag "C", server "", open
    ''' server "A" fails the last test and returns False.
    ''' </summary>
    Private Function CheckSendMessage(ByVal objMessage As Message, ByVal enmSessionType As Globals.SessionType,
                                      Optional ByVal strMessageServer As String = "") As Boolean

        'As a precursor to sending the message, the message routing flag should be set in the caller
        'based on recipient name and any file attachments.

        If enmSessionType = SessionType.P2P And objMessage.RoutingFlag <> "P" Then
            Return False
        End If

        ' Radio-only sessions refuse flag "C"; every other session refuses flag "R".
        If enmSessionType = SessionType.RadioOnly Then
            If objMessage.RoutingFlag = "C" Then Return False
        ElseIf objMessage.RoutingFlag = "R" Then
            Return False
        End If


        ' A CMS message goes out when no particular server is open, except in a radio-only
        ' session.
        If objMessage.MessageServer = strCMSMailServer And strMessageServer = "" And Not (enmSessionType = SessionType.RadioOnly) Then
            Return True
        End If

        If objMessage.MessageServer <> "" And objMessage.RoutingFlag <> "R" And objMessage.MessageServer <> strMessageServer Then
            'Skip messages addressed to mail servers that are not open
            Return False
        End If

        If objMessage.RoutingFlag <> "R" And objMessage.MessageServer <> strMessageServer Then
            'Skip messages addressed to mail servers that are not currently open
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds a key from precedence and size so the sorted list orders the Outbox. Example:
    ''' precedence 2, size 1200 gives (5 - 2) * 150000 + 1200 = 451200, key "000451200"; precedence
    ''' 4 and the same size gives 151200, which sorts first. Equal keys are bumped by one, e.g.
    ''' "000451201", so no message is lost.
    ''' </summary>
    Public Function GetOutboxMessageIDList() As Generic.SortedList(Of String, String)

        Dim lstMessageIDList As New Generic.SortedList(Of String, String)
        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                If objEntry.Value.Folder = "Outbox" Then

                    'Add sort time so that highest priority and oldest messages get sent first.  This prevents cases
                    'where a constant supply of new messages keeps older messages from ever being sent
                    Dim intPriority As Integer = CInt(objEntry.Value.Precedence)
                    Dim intSortTime As Integer = ((5 - intPriority) * 150000) + CInt(objEntry.Value.CSize)

                    Dim intIncrement As Integer = 0
                    Dim strSortTime As String
                    Do
                        ' Zero padding to nine digits makes text order match numeric order in the
                        ' SortedList.
                        strSortTime = Format(intSortTime + intIncrement, "000000000")
                        If Not lstMessageIDList.ContainsKey(strSortTime) Then Exit Do
                        intIncrement += 1
                    Loop
                    lstMessageIDList.Add(strSortTime, objEntry.Key)
                End If
            Next
        End SyncLock

        Return lstMessageIDList
    End Function

    ''' <summary>
    ''' Selects peer-to-peer or "R" messages that have a recorded event, are not yet uploaded to the
    ''' log, are under 20 days old by UTC and are under 100000 in size. A time or size that fails to
    ''' parse ends the whole scan through the outer Catch, returning the entries found so far.
    ''' </summary>
    Public Function GetMessagesNeedingToBeLogged() As Generic.List(Of RegisterEntry)

        Dim lstMessageIDList As New Generic.List(Of RegisterEntry)

        WaitForRegistryWrite()

        SyncLock objDatabaseLock
            Try
                For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                    Dim objReg As RegisterEntry = objEntry.Value
                    If objReg.PeerToPeer = "True" Or objReg.RoutingFlag = "R" Then
                        If objReg.EventAction <> "" And (objReg.Flags And UPLOADEDTOLOGFLAG) = 0 Then
                            Dim dblMsgAge As Double = (DateTime.UtcNow - CDate(objReg.Time)).TotalDays
                            Dim intMsgSize As Integer = Convert.ToInt32(objReg.CSize)
                            'Skip messages that were >20 d old or >100 KB.
                            If dblMsgAge < 20 And intMsgSize < 100000 Then
                                lstMessageIDList.Add(objReg)
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                Exceptions("[GetMessagesNeedingToBeLogged] Exception: " & Err.Description)
            End Try
        End SyncLock

        Return lstMessageIDList
    End Function

    ''' <summary>
    ''' Returns the stored time with '/' changed to '-', or "" when neither database knows the ID.
    ''' </summary>
    Public Function GetMessageTime(ByVal strMessageId As String) As String

        GetMessageTime = ""
        Dim objReg As RegisterEntry = GetRegisterEntry(strMessageId)

        If objReg.MessageId <> "" Then Return objReg.Time.Replace("/"c, "-"c)
        Return ""

    End Function

    ''' <summary>
    ''' Returns the stored CSize text, or "" for an unknown ID.
    ''' </summary>
    Public Function GetMessageSize(ByVal strMessageId As String) As String

        GetMessageSize = ""
        Dim objReg As RegisterEntry = GetRegisterEntry(strMessageId)

        If objReg.MessageId <> "" Then Return objReg.CSize

        Return ""

    End Function

    ''' <summary>
    ''' Returns a copy of the entry, from the global database if needed. An unknown ID gives an
    ''' entry whose MessageId is "", which GetMessageTime and GetMessageSize test for.
    ''' </summary>
    Public Function GetRegisterEntry(ByVal strMessageId As String) As RegisterEntry

        WaitForRegistryWrite()
        SyncLock objDatabaseLock
            If dicRegister.ContainsKey(strMessageId) Then Return dicRegister(strMessageId)
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then Return objGlobalDatabase.GetRegisterEntry(strMessageId)
            Dim objReg As New RegisterEntry
            objReg.MessageId = ""
            Return objReg
        End SyncLock

    End Function


    ''' <summary>
    ''' Takes no lock and does not wait, so ChangeFolder can call it while holding objDatabaseLock.
    ''' The folder comparison ignores case but, unlike GetFolderRegistryList, not surrounding
    ''' spaces.
    ''' </summary>
    Public Function IsMIDInFolder(ByVal strMID As String, ByVal strFolder As String) As Boolean
        If strMID = "" Then Return False

        If dicRegister.ContainsKey(strMID) = False Then
            If objGlobalDatabase.IsGlobalMessage(strMID) Then
                Return objGlobalDatabase.IsMIDInFolder(strMID, strFolder)
            End If
            Return False
        End If

        Return dicRegister(strMID).Folder = strFolder
    End Function

    ''' <summary>
    ''' Dictionary lookup is case-sensitive whatever Option Compare Text says, so the ID must match
    ''' the stored case.
    ''' </summary>
    Public Function IsMidSeen(ByVal strMid As String) As Boolean

        SyncLock objDatabaseLock
            Return dicMidsSeen.ContainsKey(strMid)
        End SyncLock


    End Function

    ''' <summary>
    ''' The callsign is ignored; any non-empty strMyPassword counts as secure. Nothing also equals
    ''' "" under VB string comparison.
    ''' </summary>
    Public Function IsSecureLogin(ByVal strCallsign As String) As Boolean

        Return strMyPassword <> ""

    End Function

    ''' <summary>
    ''' Each line holds a group name and its members, separated by '=', ';' or spaces, e.g.
    ''' "TEAM=AB1CD;EF2GH" gives key "TEAM" and value "AB1CD EF2GH". Members without "@" are
    ''' upper-cased and kept only if they pass one of the three checks. A group whose members are
    ''' all rejected is still stored with an empty list.
    ''' </summary>
    Public Sub LoadGroupAddresses()

        Dim strLine As String
        Dim strAddress As String

        dicGroupAddresses.Clear()

        If File.Exists(strGroupAddressFilePath) Then

            Dim strIniFile As String = File.ReadAllText(strGroupAddressFilePath)
            Dim srFile As StringReader = New StringReader(strIniFile)

            Do
                Try
                    strLine = srFile.ReadLine
                Catch
                    Exit Do
                End Try
                If strLine Is Nothing Then Exit Do
                strLine = strLine.Replace("="c, " "c)
                strLine = CleanSpaces(strLine.Replace(";", " "))
                Dim astrParts() As String = strLine.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If astrParts.Length > 1 Then
                    Dim strAddressList As String = ""
                    ' The group name is upper-cased but not passed through CleanGroupName here.
                    Dim strGroupName As String = astrParts(0).Trim.ToUpper            'Case insignificant
                    Try
                        For i As Integer = 1 To astrParts.Length - 1
                            strAddress = astrParts(i).Trim

                            If strAddress.IndexOf("@") = -1 Then
                                strAddress = strAddress.ToUpper
                                If objSELSALORInterop.IsValidCallsign(strAddress) = False And
                                        objSELSALORInterop.IsValidTacticalAddress(strAddress) = False And
                                        IsContactOrGroupaddress(strAddress) = False Then
                                    strAddress = ""
                                End If
                            End If

                            If strAddress <> "" Then
                                If strAddressList = "" Then
                                    strAddressList = strAddress
                                Else
                                    strAddressList = strAddressList & " " & strAddress
                                End If
                            End If
                        Next
                        ' A repeated group name makes Add throw. The empty Catch drops it, so the
                        ' first line for a name wins.
                        dicGroupAddresses.Add(strGroupName, strAddressList)
                    Catch
                    End Try
                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Moves nothing; it permanently removes Deleted Items entries older than the DelMsgExpire
    ''' setting. IDs are collected first and removed afterwards, because removing from a Dictionary
    ''' while enumerating it throws.
    ''' </summary>
    Private Sub PurgeDeletedItemsTable()

        Dim lstPurges As New List(Of String)

        Try

            'Delete those Deleted Items older than the expiration period

            intDelMsgExpire = objINIFile.GetInteger("Properties", "DelMsgExpire", intDelMsgExpire)

            'Make a list of candidates for discarding

            WaitForRegistryWrite()

            For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                Try
                    Dim dttTime As DateTime = CDate(objEntry.Value.Time)
                    ' Convert.ToInt32 rounds the age to whole days before comparing. Example with
                    ' 30 days allowed: 30.4 days rounds to 30 and is kept, 30.6 rounds to 31 and
                    ' is removed.
                    If Convert.ToInt32((DateTime.UtcNow - dttTime).TotalDays) > intDelMsgExpire And objEntry.Value.Folder = "Deleted Items" Then
                        lstPurges.Add(objEntry.Value.MessageId)
                    End If
                Catch ex As Exception
                    Exceptions("[PurgeDeletedItemsTable DateParse] Exception: " & Err.Description & "  (" & objEntry.Value.Time & ")  Msg ID: " & objEntry.Value.MessageId)
                    lstPurges.Add(objEntry.Value.MessageId)     'For now mark for deletion if date corrupt
                End Try
            Next

            'Go through the list discarding the older messages and write the new database to disk

            If lstPurges.Count > 0 Then
                For Each strMessageId As String In lstPurges
                    ' False skips the per-message file writes; the register and destinations are
                    ' each written once after the loop.
                    RemovePersonalMessage(strMessageId, False)
                Next

                WriteRegistry("PurgeDeletedItemsTable")
                WriteDestinations()
            End If

        Catch ex As Exception
            Exceptions("[PurgeDeletedItemsTable] Exception: " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Queues the message ID once for each of its destinations not yet forwarded; the queue holds
    ''' only repeats of the same ID.
    ''' </summary>
    Private Function PurgeDestinationSelection(ByVal strMessageId As String) As Queue(Of String)

        Dim lstEntriesToDiscard As New Queue(Of String)

        SyncLock objDatabaseLock
            For Each objEntry As DestinationEntry In lstDestinations
                If objEntry.MessageId = strMessageId And objEntry.ForwardedTo = "" Then
                    lstEntriesToDiscard.Enqueue(objEntry.MessageId)
                End If
            Next
        End SyncLock

        Return lstEntriesToDiscard
    End Function

    ''' <summary>
    ''' Uses two limits. The file keeps IDs seen in the last 60 days, and memory is reloaded with
    ''' only those under 22 days old. Unparsable dates are treated as 999 days old, so they drop out
    ''' of both.
    ''' </summary>
    Public Sub PurgeMidsSeenTable()

        SyncLock objDatabaseLock
            Dim sbMidsSeen As New StringBuilder
            For Each strMid As String In dicMidsSeen.Keys
                Dim strTime As String = dicMidsSeen(strMid)
                Dim dttTime As DateTime
                Try
                    dttTime = CDate(strTime)
                Catch
                    Exceptions("[PurgeMidsSeenTable 1] Bad date " & strTime)
                    dttTime = Now.AddDays(-999)
                End Try

                If dttTime > Now.AddDays(-60) Then      'Keep MidsSeen entries for 60 days
                    ' Dates are rewritten with FormatDate, so the file ends up in one date format
                    ' whatever format it was read in.
                    sbMidsSeen.Append(strMid & Chr(1) & FormatDate(dttTime) & vbCrLf)
                End If
            Next

            Try
                File.WriteAllText(strDataDirectory & "Mids Seen.txt", sbMidsSeen.ToString)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.PurgeMidsSeenTable] " & ex.Message)
            End Try

            ' Memory is rebuilt from the text just produced rather than from the file, so a failed
            ' file write still leaves the dictionary trimmed.
            dicMidsSeen.Clear()
            Dim srMidsSeen As StringReader = New StringReader(sbMidsSeen.ToString)
            While True
                Dim strLine As String = srMidsSeen.ReadLine
                If strLine Is Nothing Then Exit While
                ' Exit Sub ends the reload at a blank or short line; the SyncLock is still
                ' released.
                If strLine = "" Then Exit Sub

                Dim aMids() As String = strLine.Split(Chr(1))
                If aMids Is Nothing Then Exit While
                If aMids.Length < 2 Then Exit Sub
                Dim dttTime As DateTime
                Try
                    dttTime = CDate(aMids(1).Trim)
                Catch
                    Exceptions("[PurgeMidsSeenTable 2] Bad date " & aMids(1).Trim)
                    dttTime = Now.AddDays(-999)
                End Try

                If dttTime > Now.AddDays(-22) Then      'Re-read only those Mids less than 22 days old
                    If Not dicMidsSeen.ContainsKey(aMids(0).Trim.ToUpper) Then
                        dicMidsSeen.Add(aMids(0).Trim.ToUpper, aMids(1).Trim)
                    End If
                End If
            End While
        End SyncLock


    End Sub

    ''' <summary>
    ''' Contacts.txt lines hold address, date, name, notes and an optional post office server,
    ''' separated by Chr(1). Name and notes are read only when at least four fields exist. Reading
    ''' stops at the first blank line. A date that neither CDate nor ParseTortatraDate accepts
    ''' becomes the current UTC time. When two lines share a name, the first wins.
    ''' </summary>
    Public Sub RefreshContactsTableEntries()

        SyncLock objDatabaseLock

            ' The dictionary is emptied before reading, so contacts added only in memory and not
            ' saved are lost.
            dicContacts.Clear()

            If File.Exists(strContactsFilePath) Then

                Dim strIniFile As String = File.ReadAllText(strContactsFilePath)
                Dim srFile As StringReader = New StringReader(strIniFile)

                Do
                    Dim strLine As String = srFile.ReadLine

                    If strLine Is Nothing Then Exit Do
                    If strLine = "" Then Exit Do

                    Dim strFields() As String = strLine.Split(Chr(1))
                    If strFields.Length >= 2 Then
                        Dim objEntry As New ContactEntry
                        objEntry.strContact = strFields(0)
                        Try
                            objEntry.objDate = CDate(strFields(1))
                        Catch
                            Try
                                objEntry.objDate = ParseTortatraDate(strFields(1), #1/1/1990#)
                            Catch ex As Exception
                                objEntry.objDate = Date.UtcNow
                            End Try
                        End Try

                        If strFields.Length >= 4 Then
                            objEntry.strName = CleanGroupName(strFields(2))
                            objEntry.strNotes = strFields(3)
                            If strFields.Length >= 5 Then
                                objEntry.strPostOfficeServer = strFields(4)
                            End If
                        End If

                        If objEntry.strName = "" Then objEntry.strName = objEntry.strContact
                        ' Addresses without "@" are upper-cased. Those with "@" keep their stored
                        ' case, unlike AddContact, which lower-cases them.
                        If objEntry.strContact.Contains("@") = False Then objEntry.strContact = objEntry.strContact.ToUpper

                        Try
                            dicContacts.Add(objEntry.strName.ToUpper, objEntry)
                        Catch

                        End Try
                    End If
                Loop

            End If
            ' The file has just been read, so memory matches it. The group pass below may set the
            ' flag again.
            blnContactsDirty = False

            'Now load in contact names for every valid group address
            If File.Exists(strGroupAddressFilePath) Then

                Dim strLine As String
                Dim strIniFile As String = File.ReadAllText(strGroupAddressFilePath)
                Dim srFile As StringReader = New StringReader(strIniFile)

                Do
                    Try
                        strLine = srFile.ReadLine
                    Catch
                        Exit Do
                    End Try

                    If strLine Is Nothing Then Exit Do
                    strLine = strLine.Replace("="c, " "c)
                    strLine = CleanSpaces(strLine.Replace(";", " "))
                    Dim astrParts() As String = strLine.Split(" ".ToCharArray)
                    If astrParts.Length > 1 Then
                        Dim strGroupName As String = astrParts(0).Trim.ToUpper            'Case insignificant
                        Try
                            If objSELSALORInterop.IsValidCallsign(strGroupName) Or
                                    objSELSALORInterop.IsValidTacticalAddress(strGroupName) Then
                                Dim objContact As New ContactEntry
                                objContact.strContact = strGroupName
                                objContact.objDate = Now
                                objContact.strName = strGroupName
                                objContact.strNotes = "Group address"
                                If objContact.strContact.Contains("@") = False Then objContact.strContact = objContact.strContact.ToUpper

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
    ''' Replaces the register and destination list with the file contents, discarding unsaved
    ''' changes. Lines with fewer than 17 fields, an empty ID, a bad time or bad event fields are
    ''' left out, and any such line causes an immediate rewrite, so the file is rewritten without
    ''' them. Reading stops at the first blank line. For a repeated ID, the first line wins.
    ''' </summary>
    Private Sub RefreshMessageTableEntries()

        Try
            WaitForRegistryWrite()

            SyncLock objDatabaseLock
                ' The change flag is reset first, so only problems found in this load trigger the
                ' rewrite below.
                blnNeedRegistryWrite = False
                dicRegister.Clear()
                lstDestinations.Clear()

                'If the register file is missing, then don't try to load it
                If File.Exists(strRegisterFilePath) Then

                    Dim strData As String = File.ReadAllText(strRegisterFilePath).Trim
                    Dim srFile As StringReader = New StringReader(strData)

                    While True
                        Dim strLine As String = srFile.ReadLine
                        If strLine Is Nothing Then Exit While
                        If strLine = "" Then Exit While
                        Dim blnFlushRegistry As Boolean = False

                        Dim strFields() As String = strLine.Split(Chr(1))
                        If strFields.Length >= 17 Then
                            Dim objEntry As RegisterEntry

                            'Initialize values that may be empty in an older registry file
                            objEntry.EventAction = ""
                            objEntry.EventTime = Date.UtcNow
                            objEntry.Frequency = 0
                            objEntry.DownloadServer = ""
                            objEntry.ToDisplay = ""


                            objEntry.MessageId = strFields(0)
                            If objEntry.MessageId = "" Then blnFlushRegistry = True
                            objEntry.Time = strFields(1)
                            Try
                                Dim dttTime As DateTime = CDate(objEntry.Time)
                            Catch
                                Exceptions("[RefreshMessageTableEntries] Bad time value: " & objEntry.Time & " for message " & objEntry.MessageId & " -- " & strLine)
                                ' blnFlushRegistry also excludes this entry from the register
                                ' below, so a line with a bad time is dropped rather than
                                ' repaired.
                                blnFlushRegistry = True
                                objEntry.Time = FormatTime(Date.UtcNow)
                                blnNeedRegistryWrite = True
                            End Try
                            objEntry.Sender = strFields(2)
                            objEntry.Source = strFields(3)
                            objEntry.Precedence = strFields(4)
                            DecodeMessageOptions(strFields(5), objEntry.Attachment, objEntry.Unread, objEntry.Replied, objEntry.Forwarded,
                                                 objEntry.AttachmentsOpened, objEntry.SendPending, objEntry.Acknowledged)
                            objEntry.CSize = strFields(6)
                            objEntry.Subject = strFields(7)
                            objEntry.Folder = strFields(8)
                            objEntry.PeerToPeer = "False"
                            objEntry.MessageServer = ""
                            objEntry.DownloadServer = ""
                            objEntry.EventAction = ""
                            objEntry.EventTime = Date.MinValue
                            objEntry.Frequency = 0
                            objEntry.Location = ""

                            ' Only lines with at least 17 fields get here, so the tests up to 17
                            ' all pass. The ones that vary are 18 (Flags), 21 (the event fields)
                            ' and 22 (location).
                            If strFields.Count >= 12 Then
                                objEntry.SOLRITRAOriginator = strFields(9)
                                objEntry.SOLRITRADestination = strFields(10)
                                objEntry.SOLRITRAPath = strFields(11)
                                If strFields.Count >= 13 Then
                                    objEntry.RoutingFlag = strFields(12)
                                    If strFields.Count >= 15 Then
                                        objEntry.PeerToPeer = strFields(13)
                                        objEntry.MessageServer = strFields(14)
                                        If strFields.Count >= 16 Then
                                            objEntry.DownloadServer = strFields(15)
                                            If strFields.Count >= 17 Then
                                                objEntry.ToDisplay = strFields(16)
                                                If strFields.Length >= 18 Then
                                                    ' A non-numeric Flags field throws here, outside the
                                                    ' inner Try. The outer handler then ends the load,
                                                    ' keeping the entries read so far and loading no
                                                    ' destinations.
                                                    objEntry.Flags = Convert.ToInt32(strFields(17))
                                                    If strFields.Count >= 21 Then
                                                        Try
                                                            objEntry.EventAction = strFields(18)
                                                            objEntry.EventTime = ParseNetworkDate(strFields(19), #1/1/1990#, "")
                                                            objEntry.Frequency = CInt(strFields(20))
                                                        Catch
                                                            Exceptions("[RefreshMessageTableEntries] Exception parsing logging fields " & Err.Description & "  " & strLine)
                                                            EventsLog("[RefreshMessageTableEntries] Exception parsing logging fields " & Err.Description & "  " & strLine)
                                                            objEntry.EventAction = ""
                                                            objEntry.EventTime = Date.UtcNow
                                                            objEntry.Frequency = 0
                                                            blnNeedRegistryWrite = True
                                                            blnFlushRegistry = True
                                                        End Try
                                                        If strFields.Count >= 22 Then
                                                            objEntry.Location = strFields(21)
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    objEntry.RoutingFlag = ""
                                End If

                            Else
                                objEntry.SOLRITRAOriginator = ""
                                objEntry.SOLRITRADestination = ""
                                objEntry.RoutingFlag = ""
                                objEntry.SOLRITRAPath = ""
                            End If

                            ' Lines marked for flushing stay out of memory, and the rewrite below
                            ' removes them from the file.
                            If blnFlushRegistry Then
                                blnNeedRegistryWrite = True
                            Else
                                If dicRegister.ContainsKey(objEntry.MessageId) = False Then
                                    dicRegister.Add(objEntry.MessageId, objEntry)           'If this Message ID is already present, then silently ignore it
                                End If
                            End If

                        Else
                            blnNeedRegistryWrite = True
                        End If
                    End While
                End If

                'Process the destinations file

                If File.Exists(strDestinationsFilePath) Then

                    ' Destination lines need at least four fields and are added as read, without
                    ' checking for duplicates or for IDs missing from the register.
                    Dim strDestinationsFile As String = File.ReadAllText(strDestinationsFilePath)
                    Dim srDestinations As StringReader = New StringReader(strDestinationsFile)

                    Do
                        Dim strLine As String = srDestinations.ReadLine

                        If strLine Is Nothing Then Exit Do
                        If strLine = "" Then Exit Do

                        Dim strFields() As String = strLine.Split(Chr(1))
                        If strFields.Length >= 4 Then
                            Dim objEntry As DestinationEntry
                            objEntry.MessageId = strFields(0)
                            objEntry.Priority = strFields(1)
                            objEntry.Destination = strFields(2)
                            objEntry.ForwardedTo = strFields(3)
                            lstDestinations.Add(objEntry)
                        End If
                    Loop

                End If

                If blnNeedRegistryWrite Then
                    ' The lock is already held, so the NoLock writer is used.
                    WriteRegistryNoLock("RefreshMessageTableEntries")
                End If
                ' The deadline is cleared even if the write failed. The next change then schedules
                ' a fresh one.
                dttNextFlush = DateTime.MaxValue

            End SyncLock
        Catch ex As Exception
            Exceptions("[RefreshMessageTablesEntries] Exception " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Gives other code the same '|'-joined option text as field 5 of Registry.txt.
    ''' </summary>
    Public Function EncodeRegisterOptions(ByVal objReg As RegisterEntry) As String
        Return EncodeMessageOptions(objReg.Attachment, objReg.Unread, objReg.Replied, objReg.Forwarded,
                                  objReg.AttachmentsOpened, objReg.SendPending, objReg.Acknowledged)

    End Function

    ''' <summary>
    ''' Joins the seven flags in a fixed order, e.g. "True|False|False|False|False|False|False" for
    ''' a message that has attachments and is read. DecodeMessageOptions relies on this order.
    ''' </summary>
    Private Function EncodeMessageOptions(ByVal strAttachments As String, ByVal strUnread As String,
                                         ByVal strReplied As String, ByVal strForwarded As String,
                                         ByVal strAttachmentsOpened As String, ByVal strSendPending As String,
                                         ByVal strAcknowledged As String) As String
        Return strAttachments & "|" & strUnread & "|" & strReplied & "|" & strForwarded & "|" & strAttachmentsOpened & "|" & strSendPending & "|" & strAcknowledged

    End Function

    ''' <summary>
    ''' Reads the seven flags back by position. Missing trailing parts become "False", so a field
    ''' holding only "True" gives Attachment "True" and all other flags "False".
    ''' </summary>
    Private Sub DecodeMessageOptions(ByVal strOptions As String, ByRef strAttachments As String, ByRef strUnread As String,
                                    ByRef strReplied As String, ByRef strForwarded As String,
                                    ByRef strAttachmentsOpened As String, ByRef strSendPending As String,
                                    ByRef strAcknowledged As String)

        Dim astrOptions() As String = strOptions.Split("|")
        strAttachments = astrOptions(0)
        If astrOptions.Count > 1 Then
            strUnread = astrOptions(1)
        Else
            strUnread = "False"
        End If
        If astrOptions.Count > 2 Then
            strReplied = astrOptions(2)
        Else
            strReplied = "False"
        End If
        If astrOptions.Count > 3 Then
            strForwarded = astrOptions(3)
        Else
            strForwarded = "False"
        End If
        If astrOptions.Count > 4 Then
            strAttachmentsOpened = astrOptions(4)
        Else
            strAttachmentsOpened = "False"
        End If
        If astrOptions.Count > 5 Then
            strSendPending = astrOptions(5)
        Else
            strSendPending = "False"
        End If
        If astrOptions.Count > 6 Then
            strAcknowledged = astrOptions(6)
        Else
            strAcknowledged = "False"
        End If

    End Sub

    ''' <summary>
    ''' A missing file leaves the dictionary untouched rather than empty. Reading stops at the first
    ''' line with fewer than two fields, which includes a blank line. IDs are upper-cased and the
    ''' first line for an ID wins.
    ''' </summary>
    Private Sub RefreshMidsSeenEntries()

        SyncLock objDatabaseLock
            If File.Exists(Globals.strDataDirectory & "Mids Seen.txt") = False Then Exit Sub

            Dim strData As String = File.ReadAllText(Globals.strDataDirectory & "Mids Seen.txt")
            Dim srFile As StringReader = New StringReader(strData)
            dicMidsSeen.Clear()
            While True
                Dim strLine As String = srFile.ReadLine
                If strLine Is Nothing Then Exit Sub
                Dim astrFields() As String
                astrFields = strLine.Split(Chr(1))
                If astrFields Is Nothing Then Exit While
                If astrFields.Length < 2 Then Exit Sub
                Dim strMid As String = astrFields(0).Trim.ToUpper
                If dicMidsSeen.ContainsKey(strMid) = False Then
                    dicMidsSeen.Add(strMid, astrFields(1).Trim)
                End If
            End While
        End SyncLock

    End Sub

    ''' <summary>
    ''' Removal is by contact name, upper-cased to match the keys. No lock is taken, and Nothing
    ''' throws.
    ''' </summary>
    Public Sub RemoveContact(ByVal strName As String)

        If dicContacts.ContainsKey(strName.ToUpper) Then
            dicContacts.Remove(strName.ToUpper)
            blnContactsDirty = True
        End If

    End Sub

    ''' <summary>
    ''' Empties a folder by moving its entries to Deleted Items and clearing their send-pending
    ''' flag, not by deleting them. Each step skips its own write, so the register is written once
    ''' at the end. IDs are collected before any change, because ChangeFolder edits the dictionary
    ''' being scanned.
    ''' </summary>
    Public Sub RemoveFolderEntries(ByVal strFolderName As String)

        Dim lstPurges As New Generic.List(Of String)

        'Make a list of candidates for removal

        WaitForRegistryWrite()

        For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
            If objEntry.Value.Folder = strFolderName Then
                lstPurges.Add(objEntry.Value.MessageId)
            End If
        Next

        'Move the messages to Deleted Items and mark them as not having been sent

        For Each strMessageId As String In lstPurges
            ChangeFolder(strMessageId, "Deleted Items", False)
            SetMessageSendPending(strMessageId, False, False)
        Next

        'Flush the register

        WriteRegistry("RemoveFolderEntries")

    End Sub

    ''' <summary>
    ''' Chooses the database that holds the ID. Unlike RemovePersonalMessage, it defaults to no
    ''' flush.
    ''' </summary>
    Public Sub RemoveMessage(ByVal strMessageId As String, Optional ByVal blnFlushRegistry As Boolean = False)
        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return
        If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
            objGlobalDatabase.RemoveMessage(strMessageId, blnFlushRegistry)
        Else
            RemovePersonalMessage(strMessageId, blnFlushRegistry)
        End If

    End Sub

    ''' <summary>
    ''' Removes the register entry, its destination lines and its file in Messages; the copy in
    ''' MessagesBackup stays. An unknown ID is ignored by Remove but still marks the register
    ''' changed.
    ''' </summary>
    Public Sub RemovePersonalMessage(ByVal strMessageId As String, Optional ByVal blnFlushRegistry As Boolean = True)

        If strMessageId Is Nothing Then Return
        If strMessageId = "" Then Return
        ' The wait is skipped when this thread already holds objDatabaseLock, as when called from
        ' MoveToGlobalFolder or PurgeDeletedItemsTable callers, since waiting there could block
        ' the flush thread forever.
        If blnFlushRegistry AndAlso Not Monitor.IsEntered(objDatabaseLock) Then WaitForRegistryWrite()

        SyncLock objDatabaseLock
            dicRegister.Remove(strMessageId)
            blnNeedRegistryWrite = True
            ScheduleWriteRegistry()

            If blnFlushRegistry Then WriteRegistryNoLock("RemoveMessage")

            'Remove entries from the destinations table

            Dim lstNew As New Generic.List(Of DestinationEntry)
            For Each objEntry As DestinationEntry In lstDestinations
                If objEntry.MessageId <> strMessageId Then lstNew.Add(objEntry)
            Next
            ' The field is replaced by a new list, so code still enumerating the old list keeps
            ' its old contents.
            lstDestinations = lstNew
            lstNew = Nothing
            If blnFlushRegistry Then WriteDestinations()

            Dim strMimeFile As String = strMessagesDirectory & strMessageId & ".mime"
            If File.Exists(strMimeFile) Then
                Try
                    File.Delete(strMimeFile)
                Catch
                End Try
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes one "address Chr(1) date Chr(1) name Chr(1) notes Chr(1) post office server" line per
    ''' contact, in key order, and clears the dirty flag even if the write failed.
    ''' </summary>
    Public Sub SaveContacts()

        Dim sbContacts As New StringBuilder

        SyncLock objDatabaseLock
            For Each objEntry As KeyValuePair(Of String, ContactEntry) In dicContacts
                Dim objContact As ContactEntry = objEntry.Value
                sbContacts.Append(objContact.strContact & Chr(1) &
                    FormatDate(objContact.objDate) & Chr(1) &
                    objContact.strName & Chr(1) &
                    objContact.strNotes & Chr(1) &
                    objContact.strPostOfficeServer & vbCrLf)
            Next

            Try
                File.WriteAllText(strContactsFilePath, sbContacts.ToString)
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SaveContacts] " & ex.Message)
            End Try

            blnContactsDirty = False
        End SyncLock

    End Sub

    ''' <summary>
    ''' Takes the JSON starting at the first {"Channels" in the body and decodes it. It then
    ''' replaces SOLRITRA VHF Channels.dat with one "callsign|grid|frequency|baud|mode|service" line
    ''' per channel. A body without the JSON or without channels leaves the file as it was.
    ''' </summary>
    Private Sub SOLRITRAChannelsUpdateVHF(ByVal objMessage As Message)

        Dim intStartJSon As Integer = objMessage.Body.IndexOf("{""Channels""")
        If intStartJSon < 0 Then
            EventsLog("Unable to extract VHF channel update from message " & objMessage.MessageId)
            Return
        End If
        Dim strJSon As String = objMessage.Body.Substring(intStartJSon)
        Dim lstVHFChannels As List(Of TortatraServiceClasses.GatewayChannelReportRecord) = objSELSALORInterop.DecodeChannelReport(strJSon)

        If lstVHFChannels.Count = 0 Then
            EventsLog("No VHF channels found in update message " & objMessage.MessageId)
            Return
        End If

        Dim sbVHFChannels As New StringBuilder
        For Each objChan As TortatraServiceClasses.GatewayChannelReportRecord In lstVHFChannels
            sbVHFChannels.Append(objChan.Callsign & "|")
            sbVHFChannels.Append(objChan.Gridsquare & "|")
            sbVHFChannels.Append(objChan.Frequency & "|")
            sbVHFChannels.Append(objSELSALORInterop.ModeToBaud(objChan.Mode) & "|")
            sbVHFChannels.Append(objChan.Mode.ToString & "|")
            sbVHFChannels.Append(objChan.ServiceCode & vbCrLf)
        Next

        Try
            My.Computer.FileSystem.WriteAllText(Globals.strDataDirectory & "SOLRITRA VHF Channels.dat", sbVHFChannels.ToString, False)
            EventsLog("Received and processed SOLRITRA VHF Channels update message " & objMessage.MessageId)
            My.Forms.Main.lblAdvice.Text = "*** Received and processed SOLRITRA VHF Channels update message ***"
        Catch
            MsgBox("Unable to create SOLRITRA VHF Channels.dat: " & Err.Description)
        End Try


    End Sub

    ''' <summary>
    ''' Same steps as the VHF version, but each line is
    ''' "callsign|grid|frequency|mode|hours|service", with spaces removed from hours. A successful
    ''' write is followed by ForcePropagationUpdate.
    ''' </summary>
    Private Sub SOLRITRAChannelsUpdateHF(ByVal objMessage As Message)

        Dim intStartJSon As Integer = objMessage.Body.IndexOf("{""Channels""")
        If intStartJSon < 0 Then
            EventsLog("Unable to extract HF channel update from message " & objMessage.MessageId)
            Return
        End If
        Dim strJSon As String = objMessage.Body.Substring(intStartJSon)
        Dim lstHFChannels As List(Of TortatraServiceClasses.GatewayChannelReportRecord) = objSELSALORInterop.DecodeChannelReport(strJSon)

        If lstHFChannels.Count = 0 Then
            EventsLog("No HF channels found in update message " & objMessage.MessageId)
            Return
        End If

        Dim sbHFChannels As New StringBuilder
        ' HF lines store Mode directly, where the VHF lines store ModeToBaud(Mode) and
        ' Mode.ToString.
        For Each objChan As TortatraServiceClasses.GatewayChannelReportRecord In lstHFChannels
            sbHFChannels.Append(objChan.Callsign & "|")
            sbHFChannels.Append(objChan.Gridsquare & "|")
            sbHFChannels.Append(objChan.Frequency & "|")
            sbHFChannels.Append(objChan.Mode & "|")
            sbHFChannels.Append(objChan.Hours.Replace(" ", "") & "|")
            sbHFChannels.Append(objChan.ServiceCode & vbCrLf)
        Next

        Try
            My.Computer.FileSystem.WriteAllText(Globals.strDataDirectory & "SOLRITRA Channels.dat", sbHFChannels.ToString, False)
            ForcePropagationUpdate()
            EventsLog("Received and processed SOLRITRA HF Channels update message " & objMessage.MessageId)
            My.Forms.Main.lblAdvice.Text = "*** Received and processed SOLRITRA HF Channels update message ***"
        Catch
            MsgBox("Unable to create SOLRITRA Channels.dat: " & Err.Description)
        End Try


    End Sub

    ''' <summary>
    ''' Writes the first attachment's bytes unchanged. Its file name decides whether the VHF or the
    ''' HF channel file is replaced. ForcePropagationUpdate runs in the HF case even when the write
    ''' failed. A message without attachments throws here, and SaveMessage's handler catches it.
    ''' </summary>
    Private Sub SOLRITRAChannelsUpdate(ByVal objMessage As Message)

        Dim objAttachment As Attachment = objMessage.Attachments(0)
        If objAttachment.FileName = "VHF Channels.dat" Or objAttachment.FileName = "VHF Selected Channels.dat" Then
            Try
                File.WriteAllBytes(strDataDirectory & "SOLRITRA VHF Channels.dat", objAttachment.Image)
                EventsLog("Received and processed SOLRITRA VHF Channels update message")
                My.Forms.Main.lblAdvice.Text = "*** Received and processed SOLRITRA VHF Channels update message ***"
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " & ex.Message)
            End Try
        Else

            Try
                File.WriteAllBytes(strDataDirectory & "SOLRITRA Channels.dat", objAttachment.Image)
                EventsLog("Received and processed SOLRITRA HF Channels update message")
                My.Forms.Main.lblAdvice.Text = "*** Received and processed SOLRITRA HF Channels update message ***"
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " & ex.Message)
            End Try
            ForcePropagationUpdate()

        End If

    End Sub

    ''' <summary>
    ''' Handles a message exactly as SOLRITRAChannelsUpdate does, including its log text.
    ''' </summary>
    Private Sub SOLRITRAJsonChannelsUpdate(ByVal objMessage As Message)

        Dim objAttachment As Attachment = objMessage.Attachments(0)
        If objAttachment.FileName = "VHF Channels.dat" Or objAttachment.FileName = "VHF Selected Channels.dat" Then
            Try
                File.WriteAllBytes(strDataDirectory & "SOLRITRA VHF Channels.dat", objAttachment.Image)
                EventsLog("Received and processed SOLRITRA VHF Channels update message")
                My.Forms.Main.lblAdvice.Text = "*** Received and processed SOLRITRA VHF Channels update message ***"
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " & ex.Message)
            End Try
        Else

            Try
                File.WriteAllBytes(strDataDirectory & "SOLRITRA Channels.dat", objAttachment.Image)
                EventsLog("Received and processed SOLRITRA HF Channels update message")
                My.Forms.Main.lblAdvice.Text = "*** Received and processed SOLRITRA HF Channels update message ***"
            Catch ex As Exception
                Exceptions("[ExpressDatabase.SOLRITRAChannelsUpdate] " & ex.Message)
            End Try
            ForcePropagationUpdate()

        End If

    End Sub

    ''' <summary>
    ''' Checks only the local register, without a lock.
    ''' </summary>
    Public Function MessageInRegister(ByVal strMessageId As String) As Boolean
        MessageInRegister = dicRegister.ContainsKey(strMessageId)
    End Function

    ''' <summary>
    ''' First passes global folders on and refuses messages with no ID. Service messages that update
    ''' channels or the catalog are handled and return without being stored. Everything else gets a
    ''' register entry (if new), destination lines (if new), MIME files in Messages and
    ''' MessagesBackup, a seen-ID record, a log line and the Inbox or Outbox hook.
    ''' </summary>
    Public Sub SaveMessage(ByVal objMessage As Message, ByVal strFolder As String,
                           Optional ByVal blnEncodeMIME As Boolean = True,
                           Optional ByVal blnIncomingMessage As Boolean = False)

        'Support the global folders if this folder is global
        If objGlobalDatabase.IsGlobalFolder(strFolder) Then
            ' blnIncomingMessage is not passed on, so form-data handling is skipped for global
            ' folders.
            objGlobalDatabase.SaveMessage(objMessage, strFolder, blnEncodeMIME)
            Exit Sub
        End If

        'Reject messages without a message ID
        If objMessage.MessageId Is Nothing OrElse objMessage.MessageId = "" Then
            Globals.Exceptions("[SaveMessage] Message ID is empty. Subject: " & objMessage.Subject & " Sender: " & objMessage.Sender & " Download server: " & objMessage.DownloadServer)
            Exit Sub
        End If

        Try

            If blnEncodeMIME Then
                objMessage.EncodeMime()
                objMessage.B2AssembleMessage()
            End If

            ' Form data is read before the service checks, so it is recorded even for messages
            ' handled and not stored below.
            If blnIncomingMessage Then CheckForFormDataAttachment(objMessage.MessageId, objMessage)

            If objMessage.Sender.ToUpper = "SERVICE" Then
                If objMessage.Source.ToUpper = "SYSTEM" Then

                    'Detect and handle the SOLRITRA Channels.dat updates
                    If objMessage.Body.Trim.ToUpper = "SOLRITRA CHANNELS UPDATE" Then
                        SOLRITRAChannelsUpdate(objMessage)
                        Return
                    End If

                    ' These two inquiries are processed and then stored like ordinary messages,
                    ' since there is no Return.
                    If objMessage.Subject = "INQUIRY: SELSALOR_NEARBY" Then
                        objFormData.ProcessNearestNeighbor(objFormData.strNearestNeighborForm, objFormData.strNearestNeighborSubject, objMessage)
                    ElseIf objMessage.Subject = "INQUIRY: SELSALOR_MOBILES" Then
                        objFormData.ProcessNearestNeighbor(objFormData.str30DayPositionReportForm, objFormData.str30DayPositionReportSubject, objMessage)
                    End If

                    Dim strChannelType As String = ""
                    ' Substring(9) removes the 9-character "INQUIRY: " prefix, e.g. "INQUIRY: X"
                    ' gives "X". Only the VHF reply also deletes the "Channel Request VHF" INI
                    ' key. Both replies return without storing the message.
                    If objMessage.Subject.StartsWith("INQUIRY: ") Then strChannelType = objMessage.Subject.Substring(9).Trim
                    If strChannelType <> "" Then
                        If strChannelType = Globals.strChannelRequestVHF Then
                            SOLRITRAChannelsUpdateVHF(objMessage)
                            objINIFile.DeleteKey(CallsignAndQualifier, "Channel Request VHF")
                            Return
                        ElseIf strChannelType = Globals.strChannelRequestHF Then
                            SOLRITRAChannelsUpdateHF(objMessage)
                            Return
                        End If
                    End If

                End If
                If objMessage.Source.ToUpper = "SELSALOR" Then
                    ' StartsWith is case-sensitive here, unlike the = tests above.
                    If (objMessage.Subject.StartsWith("INQUIRY: LIST") Or
                        objMessage.Subject.StartsWith("//MARS R/INQUIRY: LIST") Or
                        objMessage.Subject.StartsWith("//SHARES R/INQUIRY: LIST") Or
                        objMessage.Subject.StartsWith("//SELSALOR R/INQUIRY: LIST")) Then
                        objExpressDatabase.TortatraCatalogUpdate(objMessage.Body)
                        Return
                    End If
                End If
            Else

                'Mark any incoming acknowledgements
                If objMessage.Subject.StartsWith("ACK:") Then
                    CheckAcknowledgement(objMessage.Body)
                ElseIf objMessage.Body.Contains("---  Ping reply from ") Then
                    CheckPingAcknowledgement(objMessage.Body)
                End If

            End If
        Catch ex As Exception
            Exceptions("[SaveMessage] " & Err.Description)
        End Try

        ' Skips the wait when this thread already holds the lock, to avoid blocking a pending
        ' flush thread that needs it.
        If Not Monitor.IsEntered(objDatabaseLock) Then WaitForRegistryWrite()

        Dim objReg As RegisterEntry
        objReg.EventAction = ""
        objReg.EventTime = Date.UtcNow
        objReg.Frequency = 0

        SyncLock objDatabaseLock
            Try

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
                    ' RemoveControl is applied only to the SOLRITRA destination and path, the two
                    ' fields here written with that call.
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
                ' Example: one To address and one Cc address gives "AB1CD..."; a single To address
                ' alone gives "AB1CD"; no To address and at most one Cc address gives "".
                If objMessage.ToAddresses.Count + objMessage.CcAddresses.Count > 1 Then
                    strToDisplay = objMessage.ToAddresses.Item(0) & "..."
                ElseIf objMessage.ToAddresses.Count = 1 Then
                    strToDisplay = objMessage.ToAddresses.Item(0)
                Else
                    strToDisplay = ""
                End If

                ' Precedence is saved as its integer text, which GetOutboxMessageIDList reads back
                ' with CInt.
                objReg.Precedence = CInt(objMessage.Precedence).ToString
                objReg.Attachment = (objMessage.Attachments.Count > 0).ToString
                objReg.Unread = objMessage.Unread.ToString
                objReg.CSize = objMessage.FormattedSize.ToString
                ' The subject is stored decoded for display, while CheckSubjectEncoding keeps the
                ' MIME copy encoded.
                objReg.Subject = objSELSALORInterop.DecodeHeader(objMessage.Subject)
                objReg.Folder = strFolder
                objReg.PeerToPeer = objMessage.PeerToPeer.ToString
                objReg.MessageServer = objMessage.MessageServer
                objReg.DownloadServer = objMessage.DownloadServer
                objReg.ToDisplay = strToDisplay
                objReg.Flags = objMessage.Flags

                ' An ID already in the register keeps its existing entry and its destination lines;
                ' the MIME files are still rewritten below.
                Try
                    Dim dttTime As DateTime = CDate(objReg.Time)
                Catch
                    Exceptions("[SaveMessage] Bad time value " & objReg.Time & " for message " & objReg.MessageId)
                    objReg.Time = FormatTime(Date.UtcNow)
                End Try
                ' A new ID is added and scheduled for writing. An existing ID's entry is left as
                ' it was.
                Dim blnNewMessage As Boolean = (dicRegister.ContainsKey(objMessage.MessageId) = False)
                If blnNewMessage Then
                    dicRegister.Add(objMessage.MessageId, objReg)
                    blnNeedRegistryWrite = True
                    ScheduleWriteRegistry()
                End If

                'The Sort Time is used to set the send priority of messages
                Dim strPriority As Integer = (5 - objMessage.Precedence) * 150000         'Weight precedence to outweigh size, smaller number = higher priority
                Dim intSortTime As Integer = strPriority + objMessage.FormattedSize

                'Store the destination entries
                Dim lstAddresses As List(Of String) = objMessage.ToAddresses
                lstAddresses.AddRange(objMessage.CcAddresses)
                If blnNewMessage Then
                For Each strDestination As String In lstAddresses
                    Dim objDest As DestinationEntry
                    objDest.MessageId = objMessage.MessageId
                    objDest.Priority = intSortTime.ToString
                    objDest.Destination = strDestination
                    objDest.ForwardedTo = ""
                    lstDestinations.Add(objDest)
                    Dim strData As String = objDest.MessageId & Chr(1) & objDest.Priority & Chr(1) & objDest.Destination & Chr(1) & objDest.ForwardedTo & vbCrLf
                    Try
                        ' Each destination is appended as one line instead of rewriting the file.
                        ' A failed append shows a message box while the lock is held.
                        My.Computer.FileSystem.WriteAllText(strDestinationsFilePath, strData, True)
                    Catch
                        MsgBox("[SaveMessage] Unable to create " & strDestinationsFilePath & "  " & Err.Description)
                    End Try
                Next
                End If

                objMessage.Mime = CheckSubjectEncoding(objMessage.Mime)

                Try
                    If Not Directory.Exists(strMessagesDirectory) Then
                        Directory.CreateDirectory(strMessagesDirectory)
                    End If
                    If Not Directory.Exists(strMessagesBackupDirectory) Then
                        Directory.CreateDirectory(strMessagesBackupDirectory)
                    End If
                    ' The backup copy is what RestoreMessages copies back later.
                    File.WriteAllText(strMessagesDirectory & objReg.MessageId & ".mime", objMessage.Mime)
                    File.WriteAllText(strMessagesBackupDirectory & objReg.MessageId & ".mime", objMessage.Mime)
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.SaveMessage] " & ex.Message)
                End Try

            Catch ex As Exception
                Exceptions("[SaveMessage2] " & Err.Description)
            End Try

        End SyncLock
        ' Runs after the lock is released, since AddMidSeen takes it again. It also runs when
        ' registering failed inside the Try.
        AddMidSeen(objReg.MessageId)

        MessageEventLog("*** Message " & objReg.MessageId & " posted to " & strFolder)

        ' Folder names are compared ignoring case, and the hooks fire for re-saved IDs as well as
        ' new ones.
        If strFolder = "Inbox" Then NewIncomingMessage(objMessage)
        If strFolder = "Outbox" Then NewOutgoingMessage(objReg.MessageId)

    End Sub

    ''' <summary>
    ''' Loads and decodes the stored MIME when the caller passes no decoded message. Each
    ''' FormData.txt attachment is parsed, and the last one decides the result. Without form data, a
    ''' message carrying a location still gets a map record. Returns whether form data was found.
    ''' </summary>
    Public Function CheckForFormDataAttachment(ByVal strMessageId As String,
                                               Optional ByVal objMessageArg As Message = Nothing) As Boolean

        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then
            objMessage = New Message
        End If

        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then Return False
        End If

        Dim blnHasFormData As Boolean = False
        For Each objAttach As Attachment In objMessage.Attachments
            If objAttach.FileName = "FormData.txt" Then
                Dim strFormData As String = ByteArrayToString(objAttach.Image)
                blnHasFormData = objFormData.ParseFormDataFile(objMessage, strFormData)
            End If
        Next
        If blnHasFormData = False Then
            If objMessage.Location IsNot Nothing AndAlso objMessage.Location <> "" Then
                Dim objFormRecord As FormRecord = objFormData.MakeMessageMapEntry(objMessage)
                If objFormRecord IsNot Nothing Then objFormData.AddIncomingFormDataRecord(objFormRecord)
            End If
        End If

        Return blnHasFormData

    End Function

    ''' <summary>
    ''' Re-encodes the text between the first "Subject: " and the next carriage return. Example:
    ''' "Subject: Hi" followed by CR gives start 9 characters after the match and end at the CR, so
    ''' "Hi" is encoded in place. Input without that header or without a CR after it is returned
    ''' unchanged.
    ''' </summary>
    Private Function CheckSubjectEncoding(ByVal strInput As String) As String
        Dim intIndex As Integer = strInput.IndexOf("Subject: ")
        If intIndex < 0 Then Return strInput

        intIndex += 9
        Dim intEnd As Integer = strInput.IndexOf(vbCr, intIndex)
        If intEnd < 0 Then Return strInput

        Dim strSubject As String = strInput.Substring(intIndex, intEnd - intIndex)
        strSubject = objSELSALORInterop.EncodeHeader(strSubject)
        Return strInput.Substring(0, intIndex) & strSubject & strInput.Substring(intEnd)

    End Function

    ''' <summary>
    ''' Appends the name and a ';' to the INI list, so the stored list is expected to be empty or to
    ''' end in ';', e.g. "A;" becomes "A;B;". The membership test is case-sensitive. The folder
    ''' lists are then rebuilt and the new folder selected.
    ''' </summary>
    Public Sub MakePersonalFolder(ByVal strFolder As String)
        Dim strFolderList As String = objINIFile.GetPersonalFolders
        Dim astrFolderList() As String = strFolderList.Split(";")
        If astrFolderList.Contains(strFolder) = False Then
            strFolderList = strFolderList & strFolder & ";"
            objINIFile.WriteString(CallsignAndQualifier, "Personal Folders", strFolderList)
            objINIFile.Flush()
            My.Forms.Main.InitializeFolderLists()
            My.Forms.Main.cmbFolders.Text = strFolder
        End If
    End Sub

    ''' <summary>
    ''' A message counts as a service message when its trimmed, lower-cased sender starts with
    ''' "service", "system" or "aprsemail" or contains "query-reply", or when its source is
    ''' "solritra_relay" or "system". A message without sender or source is not one.
    ''' </summary>
    Public Function IsServiceMessage(ByVal strMessageID As String, Optional ByVal objMessageArg As Message = Nothing) As Boolean

        'Handle both editing and actual reply cases where message is not saved
        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then
            objMessage = New Message
        End If
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = objExpressDatabase.GetMime(strMessageID)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then Return False
        End If

        If objMessage.Sender Is Nothing Or objMessage.Source Is Nothing Then Return False

        Dim strSender As String = objMessage.Sender.Trim.ToLower
        Dim strSource As String = objMessage.Source.ToLower
        If strSender.StartsWith("service") Or
            strSender.StartsWith("system") Or
            strSender.StartsWith("aprsemail") Or
            strSender.Contains("query-reply") Then Return True
        If strSource = "solritra_relay" Or strSource = "system" Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Colons become spaces before the test, so "ACK: x" lower-cases to "ack  x" and matches the
    ''' "ack " prefix. Failing the subject test, the body is checked with CheckAcknowledgement in
    ''' its non-marking mode.
    ''' </summary>
    Public Function IsAcknowledgementMessage(ByVal strMessageID As String, Optional ByVal objMessageArg As Message = Nothing) As Boolean

        'Handle both editing and actual reply cases where message is not saved
        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then
            objMessage = New Message
        End If
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = objExpressDatabase.GetMime(strMessageID)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then Return False
        End If

        'Check the subject header
        Dim strSubject As String = objSELSALORInterop.DecodeHeader(objMessage.Subject.ToLower.Replace(":"c, " "c))
        If strSubject.StartsWith("ack ") Or strSubject.Contains(" ack ") Then Return True

        'Check the message body
        Return objExpressDatabase.CheckAcknowledgement(objMessage.Body, False)


    End Function
    ''' <summary>
    ''' Uses the same markers as CheckPingAcknowledgement but only reports whether they are present,
    ''' without reading the ID.
    ''' </summary>
    Public Function IsPingAcknowledgement(ByVal strMessageID As String, Optional ByVal objMessageArg As Message = Nothing) As Boolean
        'Handle both editing and actual reply cases where message is not saved
        Dim objMessage As Message = objMessageArg
        If objMessage Is Nothing Then
            objMessage = New Message
        End If
        If objMessage.Mime Is Nothing OrElse objMessage.Mime = "" Then
            objMessage.Mime = objExpressDatabase.GetMime(strMessageID)
            objMessage.DecodeMime()
            If objMessage.Mime Is Nothing Then Return False
        End If

        'Check the message body
        Dim intIndex As Integer = objMessage.Body.IndexOf("---  Ping reply from ")
        If intIndex < 0 Then Return False
        Dim intForIndex As Integer = objMessage.Body.IndexOf(" for ", intIndex + 20)
        If intForIndex < 0 Then Return False
        intForIndex += 5
        Dim intEndIndex As Integer = objMessage.Body.IndexOf("  ---", intIndex + 12)
        If intEndIndex < 0 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Needs the acknowledgement text and a "Message-ID:" label. The ID starts 12 characters after
    ''' the label (past the colon and one space) and runs through letters and digits, at most 25
    ''' characters. Example: "Message-ID: ABC123" then CR gives "ABC123". True means an
    ''' acknowledgement was found, even when no stored message has that ID.
    ''' </summary>
    Public Function CheckAcknowledgement(ByVal strBody As String, Optional ByVal blnMarkAcknowledged As Boolean = True) As Boolean

        'Example body text
        '------ This is an automatic acknowledgement ------
        'The following message was received via APRS.
        'My acknowledgement does not confirm delivery to
        '    any other e - mail domain.

        'Message-ID: 0Q3Y10MLYDWM
        'Source: telnet
        'To: <callsign>
        'Received : 11 / 26 / 2017 11:30:15 AM UTC

        If strBody.Contains(Globals.strMessageAcknowledgementText) = False Then Return False

        Dim intIndex As Integer = strBody.IndexOf("Message-ID:")
        If intIndex < 0 Then Return False
        intIndex += 12
        ' Clamps the start so Substring cannot run past the end when the label ends the body.
        If intIndex > strBody.Length Then intIndex = strBody.Length
        Dim intEnd As Integer = intIndex + 1
        While intEnd < intIndex + 25
            If intEnd >= strBody.Length OrElse Char.IsLetterOrDigit(strBody.Chars(intEnd)) = False Then Exit While
            intEnd += 1
        End While

        Dim strAckID As String = strBody.Substring(intIndex, Math.Min(intEnd, strBody.Length) - intIndex)

        If blnMarkAcknowledged Then
            If SetMessageAcknowledged(strAckID, True) Then objMain.MessageSent()
        End If
        Return True     'Indicate we found an ACK message having out message ID

    End Function

    ''' <summary>
    ''' The ID is the text between " for " and the closing "  ---". Example: "---  Ping reply from
    ''' X: from TELNET for ABC123  ---" gives "ABC123". The " for " search starts at the last space
    ''' of the 21-character opening marker.
    ''' </summary>
    Public Function CheckPingAcknowledgement(ByVal strBody As String, Optional ByVal blnMarkAcknowledged As Boolean = True) As Boolean

        'Example body text
        '---  Ping reply from <sender>: from TELNET for <message id>  ---

        Dim intIndex As Integer = strBody.IndexOf("---  Ping reply from ")
        If intIndex < 0 Then Return False
        Dim intForIndex As Integer = strBody.IndexOf(" for ", intIndex + 20)
        If intForIndex < 0 Then Return False
        intForIndex += 5
        Dim intEnd As Integer = strBody.IndexOf("  ---", intIndex + 12)
        If intEnd < 0 Then Return False
        Dim strAckID As String = strBody.Substring(intForIndex, intEnd - intForIndex)

        If blnMarkAcknowledged Then
            If SetMessageAcknowledged(strAckID, True) Then objMain.MessageSent()
        End If
        Return True     'Indicate we found an ACK message having out message ID


    End Function

    ''' <summary>
    ''' Works on the files, not memory. It deletes every Messages\*.mime with no line in
    ''' Registry.txt and drops Destinations.txt lines whose ID has none. A missing register file is
    ''' created empty, in which case every MIME file is deleted.
    ''' </summary>
    Private Sub ScrubDatabase()

        WaitForRegistryWrite()

        'Write out an empty Registry file without a lock or flush request queued if none exists

        If File.Exists(strRegisterFilePath) = False Then
            Try
                File.WriteAllText(strRegisterFilePath, "")
                blnRegistryWritePending = False
            Catch ex As Exception
                Exceptions("[ExpressDatabase.ScrubDatabase] " & ex.Message)
                MessageBox.Show("Unable to write to " & strRegisterFilePath & vbCrLf & "Please try rebooting Windows.")
                Exit Sub
            End Try
        End If

        'Read in the register table entries 

        Dim strRegistry As String = ""
        Try
            strRegistry = File.ReadAllText(strRegisterFilePath).Trim
        Catch ex As Exception
            MessageBox.Show("Unable to open " & strRegisterFilePath & vbCrLf & "Please try rebooting Windows.")
            Exit Sub
        End Try
        Dim srRegistry As StringReader = New StringReader(strRegistry)

        Dim dicMessageIDs As New Generic.Dictionary(Of String, String)
        While True
            Dim strLine As String = srRegistry.ReadLine
            ' A Nothing line also equals "" in VB, so the end of the text ends the loop as well as
            ' a blank line.
            If strLine = "" Then Exit While
            Dim astrFields() As String = strLine.Split(Chr(1))
            If astrFields(0) <> "" And Not dicMessageIDs.ContainsKey(astrFields(0)) Then
                dicMessageIDs.Add(astrFields(0), "")
            End If
        End While

        'Check each message file in the Messages Directory against the register

        Dim astrFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Globals.strMessagesDirectory, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, {"*.mime"})

        For Each strFileName As String In astrFiles
            Try
                ' Removes the extension, then takes the last path segment as the ID, e.g.
                ' "...\Messages\ABC.mime" gives "ABC".
                strFileName = strFileName.Replace(".mime", "")
                Dim astrParts() As String = strFileName.Split("\")
                If dicMessageIDs.ContainsKey(astrParts(astrParts.GetUpperBound(0))) = False Then
                    File.Delete(strFileName & ".mime")
                End If
            Catch
            End Try
        Next

        'Scrub destinations table

        If File.Exists(strDestinationsFilePath) Then
            Dim blnChanged As Boolean = False

            Dim strDestinations As String = File.ReadAllText(strDestinationsFilePath).Trim
            Dim srDestinations As StringReader = New StringReader(strDestinations)
            Dim sbDestinations As New StringBuilder
            While True
                Dim strLine As String = srDestinations.ReadLine
                If strLine = "" Then Exit While
                Try
                    Dim astrFields() As String = strLine.Split(Chr(1))
                    If dicMessageIDs.ContainsKey(astrFields(0)) Then
                        sbDestinations.Append(strLine & vbCrLf)
                    Else
                        blnChanged = True
                    End If
                Catch
                End Try
            End While

            ' Destinations.txt is rewritten only when some line was dropped.
            If blnChanged Then
                Try
                    File.WriteAllText(strDestinationsFilePath, sbDestinations.ToString)
                Catch ex As Exception
                    Exceptions("[ExpressDatabase.ScrubDatabase] " & ex.Message)
                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' Saves the catalog text, then reloads the dialog and updates the status label even when the
    ''' save failed.
    ''' </summary>
    Public Sub TortatraCatalogUpdate(ByVal strData As String)
        Try
            File.WriteAllText(strDataDirectory & "SELSALOR Catalog.txt", strData)
            EventsLog("Received and processed SELSALOR Catalog update message")

        Catch ex As Exception
            Exceptions("[ExpressDatabase.TortatraCatalogUpdate] " & ex.Message)
            MsgBox("Unable to create SELSALOR Catalog.txt: " & Err.Description)
        End Try
        dlgSELSALORCatalog.SELSALORCatalogLoad()
        My.Forms.Main.lblAdvice.Text = "*** The Tortatra queries table has just been updated ***"

    End Sub

    ''' <summary>
    ''' Runs under objLogLock, not objDatabaseLock. Example: last backup on day 1 with a 7-day
    ''' interval backs up at or after day 8.
    ''' </summary>
    Public Sub CheckAutomaticBackup(ByVal dttTimeNow As DateTime)

        SyncLock objLogLock
            Dim dttLastAutomaticBackup As DateTime = objINIFile.GetFormattedDate(CallsignAndQualifier, "Last database backup", #1/1/1990#)
            If dttLastAutomaticBackup.AddDays(intBackupInterval) <= dttTimeNow Then
                BackupDatabases(dttTimeNow)
            End If


        End SyncLock

    End Sub

    ''' <summary>
    ''' The register is written first so the copied Registry.txt matches memory. One yyyyMMddHHmmss
    ''' stamp names every copy of this run, for every callsign. The INI records the run even when
    ''' some copies failed, and the result is False if any copy failed.
    ''' </summary>
    Public Function BackupDatabases(ByVal dttTimeNow As DateTime) As Boolean

        ' Flushes the register under objDatabaseLock.
        WriteRegistry("Backup")

        Dim strCurrentDate As String = Format(dttTimeNow, "yyyyMMddHHmmss")
        Dim strTimestamp As String = Format(dttTimeNow, "u")

        Dim blnStatus As Boolean = True

        For Each strCallsign As String In GetCallsignArray()

            If BackupCallsignDatabases(strCallsign, strCurrentDate, dttTimeNow) = False Then
                blnStatus = False
            End If
        Next
        objINIFile.WriteString(Globals.CallsignAndQualifier(), "Last database backup", strTimestamp)
        WriteRegistry("Backup")

        BackupIniFile(strCurrentDate)

        Return blnStatus

    End Function

    ''' <summary>
    ''' Copies the program's INI file into iniBackup with the run's stamp in the name. A folder that
    ''' cannot be created ends the backup of this file.
    ''' </summary>
    Private Sub BackupIniFile(ByVal strBackupDate As String)
        Dim strBackupDirectory As String = strExecutionDirectory & "iniBackup\"
        Try
            If Not Directory.Exists(strBackupDirectory) Then
                Directory.CreateDirectory(strBackupDirectory)
            End If
        Catch
            Exceptions("[BackupIniFile] Unable to create folder. " & Err.Description)
            Exit Sub
        End Try
        Dim strIniFilePath As String = strExecutionDirectory & Application.ProductName & ".ini"
        Dim strBackupIniPath As String = strBackupDirectory & "SOLRITRA Express_" & strBackupDate & ".ini"
        Try
            FileCopy(strIniFilePath, strBackupIniPath)
        Catch ex As Exception
            Exceptions("[BackupIniFile] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Copies every name in strDatabaseNames and returns False if any copy failed, without stopping
    ''' at the first failure.
    ''' </summary>
    Private Function BackupCallsignDatabases(ByVal strCallsign As String, ByVal strCurrentDate As String,
                                             ByVal dttTime As DateTime) As Boolean

        Dim blnStatus As Boolean = True

        'Do the general databases

        For Each strName As String In strDatabaseNames
            If BackupOneDatabase(strCallsign, strName, strCurrentDate, dttTime) = False Then
                blnStatus = False
            End If
        Next

        Return blnStatus

    End Function

    ''' <summary>
    ''' Example: "Mids Seen.txt" with stamp S becomes "Backup\Mids Seen_S.txt". A missing source
    ''' file counts as success. An existing copy with the same stamp is deleted first, and the
    ''' copy's creation and write times are set to the backup time.
    ''' </summary>
    Public Function BackupOneDatabase(ByVal strCallsign As String, ByVal strName As String,
                                      ByVal strCurrentDate As String, ByVal dttTime As DateTime) As Boolean

        Try

            Dim strErrors As String = ""
            Dim blnStatus As Boolean = True

            Dim strCallSignDirectory As String = strExecutionDirectory & strCallsign & "\Data\"
            Dim strBackupDirectory As String = strCallSignDirectory & "Backup\"
            Dim intIndex As Integer = strName.IndexOf("."c)
            ' A name without a dot gives IndexOf -1, Substring throws, and the outer Catch returns
            ' False.
            Dim strRoot As String = strName.Substring(0, intIndex)
            Dim strSuffix As String = strName.Substring(intIndex)
            Dim strFilePath As String = strCallSignDirectory & strName
            Dim strBackupFilePath As String = strBackupDirectory & strRoot & "_" & strCurrentDate & strSuffix
            If Not Directory.Exists(strBackupDirectory) Then
                Directory.CreateDirectory(strBackupDirectory)
            End If

            If My.Computer.FileSystem.FileExists(strFilePath) Then
                Try
                    File.Delete(strBackupFilePath)
                    File.Copy(strFilePath, strBackupFilePath)
                    File.SetCreationTime(strBackupFilePath, dttTime)
                    File.SetLastWriteTime(strBackupFilePath, dttTime)
                Catch ex As Exception
                    blnStatus = False
                    strErrors = ex.Message
                End Try
            End If
            If blnStatus = False Then EventsLog("Error backing up " & strFilePath & ": " & strErrors)
            Return blnStatus

        Catch ex As Exception
            Globals.Exceptions("[Globals.BackupOneDatabase] " & Err.Description)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Per callsign, it purges data backups (at least 30 days kept, count and age limits from
    ''' settings), backed-up messages and Temp files. It then trims iniBackup (360 days), MMTemp (7
    ''' days) and Logs (30 days). Everything runs under objLogLock.
    ''' </summary>
    Public Sub PurgeOldBackups(ByVal dttTimeNow As DateTime)

        Dim strBackupDirectory As String

        SyncLock objLogLock

            For Each strCallsign As String In GetCallsignArray()

                strBackupDirectory = strExecutionDirectory & strCallsign & "\Data\Backup\"
                'Backup files are removed when they are too old or when there are too many of them,
                'but the last 7 backups are always kept
                PurgeCallsignBackups(dttTimeNow, strBackupDirectory, 30, intMaxBackupFilesCallsign, intBackupExpiration)
                PurgeCallsignBackupMessages(dttTimeNow, strCallsign)
                PurgeCallsignTempFiles(dttTimeNow, strExecutionDirectory & strCallsign & "\Temp\")

            Next
            strBackupDirectory = strExecutionDirectory & "iniBackup\"
            PurgeCallsignBackups(dttTimeNow, strBackupDirectory, 30, intMaxIniBackupFiles, 360)
            strBackupDirectory = strExecutionDirectory & "MMTemp\"
            PurgeTempFiles(strBackupDirectory, 7)
            strBackupDirectory = strExecutionDirectory & "Logs\"
            PurgeTempFiles(strBackupDirectory, 30)

        End SyncLock

    End Sub

    ''' <summary>
    ''' Files are visited oldest first by the stamp in their names. A file is deleted only if it is
    ''' older than intMinDaysSaved and either older than intMaxDaysOld or more than intMaxFilesSaved
    ''' files remain. Example: min 30, max 20 files, 90 days, 25 files: 40-day-old files go until 20
    ''' remain, then only files over 90 days old.
    ''' </summary>
    Private Sub PurgeCallsignBackups(ByVal dttTimeNow As DateTime, ByVal strBackupDirectory As String, intMinDaysSaved As Integer, ByVal intMaxFilesSaved As Integer, ByVal intMaxDaysOld As Integer)

        Try
            Dim intMinFilesSaved As Integer = 7
            Dim strOldestBackupDate As String = Format(dttTimeNow.AddDays(-intMaxDaysOld), "yyyyMMddHHmmss")
            Dim strYoungestBackupDate As String = Format(dttTimeNow.AddDays(-intMinDaysSaved), "yyyyMMddHHmmss")
            ' A file limit below 7 lowers the always-kept minimum to match.
            If intMaxFilesSaved < intMinFilesSaved Then intMinFilesSaved = intMaxFilesSaved

            If Directory.Exists(strBackupDirectory) Then
                Dim lstBackupFiles As List(Of String) = GetSortedFileList(strBackupDirectory)

                Dim intFilesRemaining As Integer = lstBackupFiles.Count
                For Each strBackupFile As String In lstBackupFiles
                    If intFilesRemaining <= intMinFilesSaved Then Exit For
                    Dim intPosition As Integer = strBackupFile.IndexOf("_")
                    If intPosition > 0 Then
                        ' 14-digit yyyyMMddHHmmss stamps compare as text in date order. The stamp
                        ' is read from the 14 characters after the first underscore in the full
                        ' path.
                        Dim strFileDate As String = strBackupFile.Substring(intPosition + 1, 14)
                        'Only purge if file is too old and there are more than intMaxFilesSaved files left
                        If strFileDate < strYoungestBackupDate And
                            (strFileDate < strOldestBackupDate Or intFilesRemaining > intMaxFilesSaved) Then
                            Try
                                File.Delete(strBackupFile)
                                intFilesRemaining -= 1
                            Catch
                            End Try
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Exceptions("[Globals.PurgeOldDatabaseBackups] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Prefixes each path with its stamp and an underscore so a plain Sort orders by date, then
    ''' Substring(15) removes those 15 characters again. Files without an underscore are left out
    ''' and so are never purged. A name too short for 14 characters throws and ends the caller's
    ''' purge.
    ''' </summary>
    Private Function GetSortedFileList(ByVal strBackupDirectory As String) As List(Of String)
        Dim lstBackupFiles As New List(Of String)
        If Directory.Exists(strBackupDirectory) Then
            Dim lstSortedFiles As New List(Of String)

            Dim astrFiles() As String = Directory.GetFiles(strBackupDirectory)
            For Each strFileName As String In astrFiles
                Dim intPosition As Integer = strFileName.IndexOf("_")
                If intPosition > 0 Then
                    Dim strFileDate As String = strFileName.Substring(intPosition + 1, 14)
                    lstSortedFiles.Add(strFileDate & "_" & strFileName)
                End If
            Next
            lstSortedFiles.Sort()
            For Each strSortedName As String In lstSortedFiles
                lstBackupFiles.Add(strSortedName.Substring(15))
            Next
        End If
        Return lstBackupFiles

    End Function

    ''' <summary>
    ''' Backed-up MIME files are kept for at least 365 days, and at least intMaxBackupFilesCallsign
    ''' files always remain. A file is deleted when either its creation or its last-write time is
    ''' older than the limit. intRemaining counts deletions.
    ''' </summary>
    Private Sub PurgeCallsignBackupMessages(ByVal dttTimeNow As DateTime, ByVal strCallsign As String)

        Try
            'Delete the oldest backed up messages beyond the maximum number of files saved
            Dim intMaxDaysOld As Integer = intBackupExpiration

            If intMaxDaysOld < 365 Then intMaxDaysOld = 365
            Dim dttOldestBackupDate As Date = dttTimeNow.AddDays(-intMaxDaysOld)
            Dim strMessagesBackupDirectory As String = strExecutionDirectory & strCallsign & "\MessagesBackup\"

            If Directory.Exists(strMessagesBackupDirectory) Then
                Dim lstFileList As List(Of String) = GetFilesSortedByDate(strMessagesBackupDirectory, False)
                Dim intRemaining As Integer = 0

                For Each strFile As String In lstFileList
                    If (lstFileList.Count - intRemaining) <= intMaxBackupFilesCallsign Then Exit For
                    Dim dttFileDate As DateTime = File.GetCreationTime(strFile)
                    Dim dttModify As DateTime = File.GetLastWriteTime(strFile)
                    If dttFileDate < dttOldestBackupDate Or dttModify < dttOldestBackupDate Then
                        Try
                            File.Delete(strFile)
                            intRemaining += 1
                        Catch
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Exceptions("[PurgeCallsignBackupMessages] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes Temp files created more than 2 days before dttTimeNow. A failed delete ends the
    ''' whole loop through the outer Catch.
    ''' </summary>
    Private Sub PurgeCallsignTempFiles(ByVal dttTimeNow As DateTime, ByVal strTempDirectory As String)
        Try
            If Directory.Exists(strTempDirectory) Then
                Dim dttFileDate As DateTime
                For Each strFile As String In Directory.GetFiles(strTempDirectory)
                    dttFileDate = File.GetCreationTime(strFile)
                    If dttTimeNow.Subtract(dttFileDate).TotalDays > 2 Then
                        File.Delete(strFile)
                    End If
                Next
            End If
        Catch ex As Exception
            Globals.Exceptions("[Globals.PurgeCallsignTempFiles] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Ages files by last-write time against the local clock rather than a passed time, and returns
    ''' how many were deleted. Errors end the scan silently, returning the count so far.
    ''' </summary>
    Public Function PurgeTempFiles(ByVal strFolder As String, ByVal intDaysOld As Integer) As Integer
        If Not Directory.Exists(strFolder) Then Return 0
        Dim dttNow As DateTime = Date.Now
        Dim intCount As Integer = 0
        Try
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(strFolder)
            If dirInfo Is Nothing Then Return 0
            For Each fileSource As FileInfo In dirInfo.GetFiles("*.*", SearchOption.TopDirectoryOnly)
                If (dttNow - fileSource.LastWriteTime).TotalDays > intDaysOld Then
                    File.Delete(fileSource.FullName)
                    intCount += 1
                End If
            Next
        Catch
        End Try
        Return intCount
    End Function
    ''' <summary>
    ''' Lists the stamps of the Registry backups in this callsign's Backup folder, newest first.
    ''' Text order of the 14-digit stamps is date order.
    ''' </summary>
    Public Function SetupRestoreDates() As List(Of String)
        Dim lstBackupDates As New List(Of String)
        Try
            Dim intPosition As Integer
            Dim strBackupDirectory As String = strDataDirectory & "Backup\"
            If Directory.Exists(strBackupDirectory) Then
                For Each strPath As String In Directory.GetFiles(strBackupDirectory)
                    intPosition = strPath.IndexOf("Registry_")
                    If intPosition > 0 And strPath.EndsWith(".txt") Then
                        lstBackupDates.Add(strPath.Substring(intPosition + 9, 14))
                    End If
                Next
            End If
        Catch ex As Exception
            Exceptions("[Globals.SetupRestoreDates] " & Err.Description)
        End Try

        lstBackupDates.Sort()
        lstBackupDates.Reverse()
        Return lstBackupDates

    End Function

    ''' <summary>
    ''' The register is written first. After a successful write its change flag is clear, so a timed
    ''' flush will not replace the restored Registry.txt unless the register changes again. Clearing
    ''' blnContactsDirty keeps Close from overwriting the restored Contacts.txt. Files without a
    ''' backup for that stamp are left as they are.
    ''' </summary>
    Public Function RestoreDatabases(ByVal strDate As String) As Boolean

        Dim blnStatus As Boolean = True
        If Directory.Exists(Globals.strDataDirectory & "Backup\") = False Then Return False

        WriteRegistry("Backup")

        For Each strName As String In strDatabaseNames
            If RestoreOneDatabase(strName, strDate) = False Then
                blnStatus = False
            End If
        Next

        ReportEvent("UseDatabaseBackup", strDate)
        MessageEventLog("*** Message databases restored to " & strDate)

        blnContactsDirty = False
        Return blnStatus

    End Function

    ''' <summary>
    ''' The live file is deleted, with failures ignored, then replaced by the backup copy. If the
    ''' delete failed, Copy throws because the target exists, and the result is False. A missing
    ''' backup file counts as success.
    ''' </summary>
    Private Function RestoreOneDatabase(ByVal strName As String, ByVal strDate As String) As Boolean

        Dim blnStatus As Boolean = True

        Try
            Dim intIndex As Integer = strName.IndexOf("."c)
            Dim strRoot As String = strName.Substring(0, intIndex)
            Dim strSuffix As String = strName.Substring(intIndex)
            Dim strFilePath As String = strDataDirectory & "Backup\" & strRoot & "_" & strDate & strSuffix
            Dim strNewFilePath As String = strDataDirectory & strName
            If File.Exists(strFilePath) Then
                If File.Exists(strNewFilePath) Then
                    Try
                        File.Delete(strNewFilePath)
                    Catch
                    End Try
                End If
                Try
                    File.Copy(strFilePath, strNewFilePath)
                Catch ex As Exception
                    blnStatus = False
                End Try
            End If
        Catch ex As Exception
            Exceptions("[Globals.RestoreOneDatabase] " & Err.Description)
            blnStatus = False
        End Try

        Return blnStatus

    End Function

    ''' <summary>
    ''' strDate is not used: every file in MessagesBackup is copied over its namesake in Messages,
    ''' and each copy is logged. A failed copy makes the result False but does not stop the loop.
    ''' </summary>
    Public Function RestoreMessages(ByVal strDate As String) As Boolean

        Dim blnStatus As Boolean = True

        'Restore the contents of the Messages folder
        Try
            If Directory.Exists(strMessagesBackupDirectory) Then
                For Each strFile As String In Directory.GetFiles(strMessagesBackupDirectory)
                    Dim intPosition As Integer = strFile.LastIndexOf("\")
                    If File.Exists(strFile) And (intPosition > 0) Then
                        Dim strNewFile As String = strMessagesDirectory & strFile.Substring(intPosition + 1)
                        If File.Exists(strNewFile) Then
                            Try
                                File.Delete(strNewFile)
                            Catch
                            End Try
                        End If
                        Try
                            My.Computer.FileSystem.CopyFile(strFile, strNewFile)
                            EventsLog("Restored from backup: " & strNewFile)
                        Catch
                            blnStatus = False
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Exceptions("[PurgeCallsignBackupMessages] " & Err.Description)
            blnStatus = False
        End Try

        Return blnStatus
    End Function

    ''' <summary>
    ''' Builds a read acknowledgement for a stored message and queues it in the Outbox. Its body
    ''' starts with strMessageAcknowledgementText and has a "Message-ID:" line, the two things
    ''' CheckAcknowledgement looks for. The original is then marked as having its ACK posted.
    ''' </summary>
    Public Sub PostMessageReadAcknowledgement(ByVal strMessageId As String)

        Dim objMessage As New Message
        objMessage.Mime = GetMime(strMessageId)
        objMessage.DecodeMime()

        Dim strSenderForReply As String = objMessage.GetSenderForReply
        Dim strBody As String = Globals.strMessageAcknowledgementText & vbCrLf & vbCrLf &
                "The following message was received by " & strSenderForReply & vbCrLf & vbCrLf & "Subject: " & Globals.objSELSALORInterop.DecodeHeader(objMessage.Subject) & vbCrLf & "Sender: " & objMessage.Sender &
                vbCrLf & "To: " & strSenderForReply & vbCrLf & "Received: " & GetMessageTime(strMessageId) & " UTC" & vbCrLf &
                "Acknowledged: " & Globals.TimestampStandard() & " UTC" & vbCrLf & "Message-ID: " & strMessageId &
                vbCrLf & "Number of attachments: " & objMessage.Attachments.Count.ToString & vbCrLf &
                "Size: " & GetMessageSize(strMessageId) & vbCrLf & vbCrLf & Globals.strNoMessageChangesText

        Dim strTo As String = objMessage.Sender
        ' String.Replace is case-sensitive, so the three common spellings of the prefix are
        ' removed one at a time.
        strTo = strTo.Replace("smtp:", "")
        strTo = strTo.Replace("SMTP:", "")
        strTo = strTo.Replace("Smtp:", "")

        Dim strSubject As String
        ' An existing "ACK:" prefix, in any case, is kept rather than doubled.
        If objMessage.Subject.ToUpper.StartsWith("ACK:") = False Then
            strSubject = "ACK: " & objMessage.Subject
        Else
            strSubject = objMessage.Subject.Trim
        End If

        Dim blnP2P As Boolean = objMessage.PeerToPeer


        Dim objNewMessage As New Message
        With objNewMessage
            .MessageDate = Date.UtcNow
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Sender = strSenderForReply
            .ReplyTo = strSenderForReply
            .Source = strSenderForReply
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

        ' SaveMessage encodes the MIME again by default. SetMessageSendPending then writes
        ' Registry.txt at once, because its write flag defaults to True.
        SaveMessage(objNewMessage, "Outbox")
        SetMessageSendPending(objNewMessage.MessageId, True)

        objMain.MessageSent()

        SetMessageSentAck(strMessageId, True)


    End Sub

    ''' <summary>
    ''' Returns copies of the entries whose time lies in the range, both ends included, each with
    ''' its own list of destination entries. The entries are value types, so attaching lists changes
    ''' only the copies. An unparsable time counts as the current UTC time.
    ''' </summary>
    Public Function GetRegistryList(ByVal dttStart As DateTime, ByVal dttEnd As DateTime) As Generic.List(Of RegisterEntry)

        Dim lstRegisters As New Generic.List(Of RegisterEntry)
        Try
            SyncLock objDatabaseLock
                For Each objEntry As KeyValuePair(Of String, RegisterEntry) In dicRegister
                    Dim objReg As RegisterEntry = objEntry.Value
                    Dim dttMessageTime As DateTime
                    Try
                        dttMessageTime = CDate(objReg.Time)
                    Catch
                        Exceptions("[GetRegistryList Parse time] Exception: " & Err.Description)
                        dttMessageTime = Date.UtcNow
                    End Try
                    If dttMessageTime >= dttStart And dttMessageTime <= dttEnd Then
                        'Attach list of destinations to each registry entry
                        objReg.lstDestinations = New Generic.List(Of DestinationEntry)
                        For Each objDest As DestinationEntry In lstDestinations
                            If objDest.MessageId = objReg.MessageId Then
                                objReg.lstDestinations.Add(objDest)
                            End If
                        Next
                        lstRegisters.Add(objReg)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Exceptions("[GetRegistryList] Exception: " & Err.Description)
        End Try

        Return lstRegisters

    End Function

End Class

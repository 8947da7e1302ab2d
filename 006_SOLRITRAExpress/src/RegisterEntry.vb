' Flat record of one message event, holding identifiers, times, routing, folder and status fields,
' mostly as strings. An integer Flags field takes bit values from the two constants, and a list
' carries the message's destinations.
Imports System.Collections.Generic

Public Structure RegisterEntry
    Public MessageId As String
    Public Time As String
    ''' <summary>
    ''' Kept alongside the string Time, so the two can hold different forms of a time.
    ''' </summary>
    Public EventTime As DateTime
    Public EventAction As String
    Public Frequency As Integer
    Public Sender As String
    Public Source As String
    Public SOLRITRAOriginator As String
    Public SOLRITRADestination As String
    Public RoutingFlag As String
    Public SOLRITRAPath As String
    Public Location As String
    Public MessageServer As String
    Public DownloadServer As String
    Public Precedence As String
    Public Attachment As String
    Public CSize As String
    Public Subject As String
    Public ToDisplay As String
    Public Folder As String
    Public Unread As String
    Public Replied As String
    Public Forwarded As String
    Public AttachmentsOpened As String
    Public Acknowledged As String
    Public SendPending As String
    Public PeerToPeer As String
    Public Flags As Integer
    ''' <summary>
    ''' A new or default structure leaves this Nothing, so a List must be assigned before
    ''' destinations are added.
    ''' </summary>
    Public lstDestinations As List(Of DestinationEntry)

    ''' <summary>
    ''' Flag bits for Flags: 1 and 2 do not overlap, so both can be set together (1 Or 2 = 3) and
    ''' tested separately with And.
    ''' </summary>
    Public Const reSentAck As Integer = 1
    Public Const reUploadedToLog As Integer = 2


End Structure

''' <summary>
''' Holds one message's fields for export; status flags are kept as strings, which the CSV writer
''' counts as true only when they read "true" in any letter case.
''' </summary>
Public Class Message309
    Public Folder As String
    Public Sender As String
    Public Recipients As List(Of String)
    Public Subject As String
    Public Location As String
    Public MsgDate As DateTime
    Public MsgId As String
    Public Order As Long
    Public Unread As String
    Public Replied As String
    Public Forwarded As String
    Public AttachmentsOpened As String
    Public Acknowledged As String
    Public Attachment As String
    Public CSize As String
    Public MsgType As String
End Class

''' <summary>
''' Three strings for a query: identifier, description and size, with the size held as text.
''' </summary>
Public Structure QueryRecord
    Dim QueryId As String
    Dim Description As String
    Dim Size As String
End Structure

Public Class ContactEntry
    Public strContact As String
    Public strName As String = ""
    ''' <summary>
    ''' No initializer, so this starts at Date.MinValue.
    ''' </summary>
    Public objDate As Date
    Public strNotes As String = ""
    Public strPostOfficeServer As String = ""
End Class

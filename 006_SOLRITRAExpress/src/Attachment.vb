''' <summary>
''' Holds a file name and declared size alongside its raw bytes in Image.
''' </summary>
Public Structure Attachment
    Dim FileName As String
    Dim FileSize As Integer
    Dim Image() As Byte
End Structure

''' <summary>
''' Four string fields pairing a message identifier with its priority, destination and forwarding.
''' </summary>
Public Structure DestinationEntry
    Dim MessageId As String
    Dim Priority As String
    Dim Destination As String
    Dim ForwardedTo As String
End Structure

''' <summary>
''' Five link direction values, 0 to 4, with Unknown last after Sending.
''' </summary>
Public Enum LinkDirection
    Disconnected
    Calling
    Receiving
    Sending
    Unknown
End Enum

''' <summary>
''' A callsign, relay and frequency, each stored as a string rather than a number.
''' </summary>
Public Structure RPRStation
    Dim Callsign As String
    Dim Relay As String
    Dim Frequency As String
End Structure

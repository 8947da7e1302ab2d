''' <summary>
''' Connection settings kept as strings: callsign, two relays, connection type, baud and frequency.
''' </summary>
Public Structure P2PStation
    Dim Callsign As String
    Dim RelayOne As String
    Dim RelayTwo As String
    Dim ConnectionType As String
    Dim Baud As String
    Dim Frequency As String
End Structure

''' <summary>
''' Contract for a serial-attached controller: Open a port at a baud rate, Connect to a callsign
''' with up to two relays, then exchange bytes through DataToSend and DataReceived. Sent and
''' received byte counts are reported through events.
''' </summary>
Public Interface IPacketTNC
    Sub SendTest()
    Sub SendStationId()

    Event TNCBytesSent(intBytes As Int32)
    Event TNCBytesReceived(intBytes As Integer)
    Sub Connect(strCallsign As String, Optional strRelayOne As String = "", Optional strRelayTwo As String = "", Optional strConnectionType As String = "Direct")
    Function DataReceived() As Byte()
    Sub Disconnect(Optional blnHardDisconnect As Boolean = False)
    Function Open(strSerialPort As String, intSerialBaud As Int32) As Boolean
    Sub Abort()
    Sub Close()
    Sub DataToSend(bytData() As Byte)
    Function ErrorDescription() As String
End Interface

''' <summary>
''' Contract for a connection session: start an automatic connection to a callsign on a frequency,
''' optionally with a mode and two relays, then check whether it is active or connecting, send
''' controller commands, and close or show it.
''' </summary>
Public Interface Session
    Sub CenterFrequency(strCenterFrequency As String)

    Sub StartAutomaticConnection(strCallsign As String, intFrequency As Int32, Optional strMode As String = "", Optional strRelayOne As String = "", Optional strRelayTwo As String = "")
    Sub RemoteCallsign(strCallsign As String)

    Function Active() As Boolean
    Function StartAutoSend() As Boolean
    Function Radio() As Radio
    Function ConnectionInProgress() As Boolean
    Function TNCCommandToSend(strCommand As String) As Boolean
    Sub CloseSession()
    Sub ShowSession()
End Interface

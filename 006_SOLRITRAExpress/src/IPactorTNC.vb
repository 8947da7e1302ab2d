''' <summary>
''' Contract for a controller that callers open, poll and drive through a connection to a callsign.
''' Outbound data goes in as bytes or text through DataToSend, while received data and data echoed
''' as sent come back as Queue objects rather than arrays. Link direction, offset, rate, level,
''' state and status are read-only properties, and each of those six has a matching Check event.
''' Ready-state changes, connection, disconnection, encryption and radio responses arrive as events,
''' and radio commands go out as raw bytes through SendRadioCommand.
''' </summary>
Public Interface IPactorTNC

    Event CheckTNCLinkDirection()
    Event CheckTNCLinkOffset()
    Event CheckTNCLinkRate()
    Event CheckTNCLinkLevel()
    Event CheckTNCLinkState()
    Event CheckTNCLinkStatus()

    Event OnConnected(strCallsign As String)
    Event OnDisconnected()
    Event OnEncrypted(blnIsEncrypted As Boolean)
    Event TNCBytesSent(intBytes As Int32)
    Event TNCReadyState(enmReadyState As ReadyState)
    Event TNCBytesReceived(intBytes As Int32)
    Event RadioDataReceived(bytRadioResponse() As Byte)

    Sub Abort()
    Sub Break()
    Sub ClearOutboundBuffers()
    Sub Close()
    Sub Connect(strCallsign As String)
    Function DataEchoedAsSent() As System.Collections.Queue
    Function DataReceived() As Queue
    Sub DataToSend(bytData As Byte())
    Sub DataToSend(strData As String)
    Sub Disconnect(Optional blnHardDisconnect As Boolean = False)
    Function IsValidTNCVersion() As Boolean
    Sub NewStart()
    Sub Over()
    Sub Poll()
    Sub SendRadioCommand(bytCommand() As Byte)
    Sub StartFECID(strCallsign As String)
    Sub TestTNC(Optional blnPSK As Boolean = False)
    ReadOnly Property ErrorDescription() As String

    ReadOnly Property ReadyState() As ReadyState

    ReadOnly Property RemoteCallsign As String
    Sub SetCallsignHost(strNewCallsign As String)

    ReadOnly Property TNCLinkDirection As LinkDirection
    ReadOnly Property TNCLinkOffset() As Int32
    ReadOnly Property TNCLinkRate() As Int32
    ReadOnly Property TNCLinkLevel() As Int32
    ReadOnly Property TNCLinkSpeedLevel() As Int32
    Sub FECCallsign()
    Sub PollRadioResponse()
    ReadOnly Property TNCLinkState() As LinkState
    ReadOnly Property TNCLinkStatus() As LinkStatus


End Interface

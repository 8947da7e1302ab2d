Imports System.Runtime.Serialization

' The program names these classes TortatraServiceClasses, outside the TortatraInterop namespace.
Namespace Global.TortatraServiceClasses

    ''' <summary>
    ''' One service a mesh node advertises, as the program lists it.
    ''' </summary>
    Public Class MeshNodeEntry
        Public Property ServiceName As String
        Public Property ip As String
        Public Property port As String
        Public Property ServiceLink As String
        Public Property DisplayName As String
    End Class

    ''' <summary>
    ''' One channel of the gateway channel report. Mode is the numeric mode code.
    ''' </summary>
    <DataContract()>
    Public Class GatewayChannelReportRecord
        <DataMember()> Public Property Callsign As String
        <DataMember()> Public Property Gridsquare As String
        <DataMember()> Public Property Frequency As Integer
        <DataMember()> Public Property Mode As Integer
        <DataMember()> Public Property Hours As String
        <DataMember()> Public Property ServiceCode As String
    End Class

    ''' <summary>
    ''' The gateway channel report: {"Channels":[...], ...}.
    ''' </summary>
    <DataContract()>
    Public Class GatewayChannelReport
        Inherits Global.TortatraInterop.WebServiceResponse
        <DataMember()> Public Property Channels As List(Of GatewayChannelReportRecord)
    End Class

    ''' <summary>
    ''' A message pickup station registered for a callsign.
    ''' </summary>
    Public Class MessagePickupStationRecord
        Public Property Timestamp As DateTime
        Public Property Callsign As String
        Public Property MpsCallsign As String
    End Class

    Public Enum ClientType
        SOLRITRAExpress
    End Enum

    Public Enum EventType
        Sent
        Received
    End Enum

    Public Enum TrafficType
        Normal
        P2P
        Relay
    End Enum

    ''' <summary>
    ''' A peer-to-peer or relayed message to be logged with the message server.
    ''' </summary>
    <DataContract()>
    Public Class TrafficAdd
        <DataMember()> Public Property MessageId As String
        <DataMember()> Public Property Callsign As String
        <DataMember()> Public Property TimeStamp As DateTime
        <DataMember()> Public Property Frequency As Integer
        <DataMember()> Public Property Client As ClientType
        <DataMember()> Public Property Mime As String
        <DataMember()> Public Property [Event] As EventType
        <DataMember()> Public Property TrafficType As TrafficType
    End Class

End Namespace

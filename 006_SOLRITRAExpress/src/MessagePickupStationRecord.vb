' Serializable record pairing a callsign with a message pickup station callsign and a timestamp.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<DataContract()> Public Class MessagePickupStationRecord
    <DataMember()> _
    Public Property Timestamp As DateTime
    <DataMember()> _
    Public Property Callsign As String
    <DataMember()> _
    Public Property MpsCallsign As String
End Class

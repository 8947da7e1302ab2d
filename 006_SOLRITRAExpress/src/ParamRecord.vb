' Serializable callsign parameter given as a name and value with a timestamp; because it inherits
' WebServiceResponse, each record also carries error and server fields.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<DataContract()> Public Class ParamRecord
    Inherits WebServiceResponse

    <DataMember()> _
    Public Property Timestamp As DateTime
    <DataMember()> _
    Public Property Callsign As String
    <DataMember()> _
    Public Property Param As String
    <DataMember()> _
    Public Property Value As String
End Class

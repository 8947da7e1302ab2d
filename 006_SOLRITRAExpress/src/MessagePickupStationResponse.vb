' Web service reply that carries message pickup station records plus the inherited error and
' server fields.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<DataContract()> Public Class MessagePickupStationResponse
    Inherits WebServiceResponse

    <DataMember()> _
    Public Property MpsList As Generic.List(Of MessagePickupStationRecord)
End Class

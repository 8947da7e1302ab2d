' Base data contract for web service replies, giving each one an error code, an error message and
' a server name.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<DataContract()> Public Class WebServiceResponse
    <DataMember()> _
    Public Property ErrorCode As Integer
    <DataMember()> _
    Public Property ErrorMessage As String
    <DataMember()> _
    Public Property ServerName As String
End Class

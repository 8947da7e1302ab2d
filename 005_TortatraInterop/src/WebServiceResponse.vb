' Shared data contract base for service replies, serializing an error code, error message and
' server name.
Imports System
Imports System.Runtime.Serialization
Imports System.ServiceModel.Web

<DataContract()> _
Public Class WebServiceResponse

    <DataMember()> _
    Public Property ErrorCode As Integer
    <DataMember()> _
    Public Property ErrorMessage As String
    <DataMember()> _
    Public Property ServerName As String

End Class

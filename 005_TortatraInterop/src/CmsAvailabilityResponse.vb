' Reports three availability flags as a data contract, inheriting the error code, message and
' server name from WebServiceResponse.
Imports System
Imports System.Runtime.Serialization
Imports System.ServiceModel.Web
Imports System.Collections.Concurrent

<DataContract()> _
Public Class CmsAvailabilityResponse
    Inherits WebServiceResponse

    <DataMember()> _
    Public Property ServerOnline As Boolean
    <DataMember()> _
    Public Property DatabaseOnline As Boolean
    <DataMember()> _
    Public Property TelentServerOnline As Boolean

End Class

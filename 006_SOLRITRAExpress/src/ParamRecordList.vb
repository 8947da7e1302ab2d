' Web service reply holding a list of parameter records along with the inherited error fields.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<DataContract()> Public Class ParamRecordList
    Inherits WebServiceResponse

    <DataMember()> _
    Public Property ParamList As Generic.List(Of ParamRecord)
End Class

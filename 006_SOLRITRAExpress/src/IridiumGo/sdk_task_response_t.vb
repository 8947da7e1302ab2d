Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    ''' <summary>
    ''' The device's answer to one task of a performTask request.
    ''' </summary>
    <Serializable>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_task_response_t
        Implements INotifyPropertyChanged

        Private responseCodeField As Integer

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property responseCode As Integer
            Get
                Return Me.responseCodeField
            End Get
            Set(value As Integer)
                Me.responseCodeField = value
                Me.RaisePropertyChanged("responseCode")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

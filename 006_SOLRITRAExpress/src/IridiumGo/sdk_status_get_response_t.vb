Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    ''' <summary>
    ''' Reply to getStatus: the list of status values.
    ''' </summary>
    <Serializable>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_status_get_response_t
        Implements INotifyPropertyChanged

        Private statusField As sdk_status_t()

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property status As sdk_status_t()
            Get
                Return Me.statusField
            End Get
            Set(value As sdk_status_t())
                Me.statusField = value
                Me.RaisePropertyChanged("status")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

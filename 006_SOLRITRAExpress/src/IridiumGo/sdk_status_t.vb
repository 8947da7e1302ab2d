Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    ''' <summary>
    ''' One status value reported by the device, by name.
    ''' </summary>
    <Serializable>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_status_t
        Implements INotifyPropertyChanged

        Private nameField As String

        Private valueField As String

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property name As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
                Me.RaisePropertyChanged("name")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property value As String
            Get
                Return Me.valueField
            End Get
            Set(value As String)
                Me.valueField = value
                Me.RaisePropertyChanged("value")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

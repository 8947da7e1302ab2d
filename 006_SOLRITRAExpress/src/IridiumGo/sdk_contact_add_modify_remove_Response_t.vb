' Holds the reply to a request as an integer error value and a message text, read and written by
' XmlSerializer as unqualified child elements in a fixed order. Each setter stores its value and
' then raises PropertyChanged with the property's name, so bound listeners see every assignment.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    <Serializable>
    <System.CodeDom.Compiler.GeneratedCode("System.Xml", "4.8.4084.0")>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_contact_add_modify_remove_Response_t
        Implements INotifyPropertyChanged

        Private errorField As Integer

        Private errorMessageField As String

        ''' <summary>
        ''' Order 0 puts this element before errorMessage; serialized output and expected input keep
        ''' that order.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property [error] As Integer
            Get
                Return Me.errorField
            End Get
            Set(value As Integer)
                Me.errorField = value
                ' Raised on every assignment, even when the new value equals the old one.
                Me.RaisePropertyChanged("error")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property errorMessage As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
                Me.RaisePropertyChanged("errorMessage")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Sends Me as sender; if no handler is attached, RaiseEvent does nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

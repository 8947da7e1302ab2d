Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    ''' <summary>
    ''' The user name and password sent with every device request.
    ''' </summary>
    <Serializable>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_user_credentials_t
        Implements INotifyPropertyChanged

        Private userNameField As String

        Private passwordField As String

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property userName As String
            Get
                Return Me.userNameField
            End Get
            Set(value As String)
                Me.userNameField = value
                Me.RaisePropertyChanged("userName")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property password As String
            Get
                Return Me.passwordField
            End Get
            Set(value As String)
                Me.passwordField = value
                Me.RaisePropertyChanged("password")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

' Carries two version texts, an API version and a firmware version, as unqualified XML elements in
' that order. Both setters store the value and then raise PropertyChanged with the property's
' name. The values are plain strings, with no parsing or comparison done here.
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
    Public Class sdk_version_t
        Implements INotifyPropertyChanged

        Private apiVersionField As String

        Private firmwareVersionField As String

        ''' <summary>
        ''' Order 0 places apiVersion before firmwareVersion in the XML.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property apiVersion As String
            Get
                Return Me.apiVersionField
            End Get
            Set(value As String)
                Me.apiVersionField = value
                ' Fires after the field changes, including when the same text is set again.
                Me.RaisePropertyChanged("apiVersion")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property firmwareVersion As String
            Get
                Return Me.firmwareVersionField
            End Get
            Set(value As String)
                Me.firmwareVersionField = value
                Me.RaisePropertyChanged("firmwareVersion")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Sends Me as sender; with no handlers attached, nothing happens.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

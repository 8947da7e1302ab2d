' Describes one contact as an id, a name, a number text and a favourite flag, mapped to
' unqualified XML elements whose order is fixed by the Order values 0 to 3. Every property setter
' writes its backing field first and then raises PropertyChanged with the property's name, so a
' handler reading the property sees the new value. Number is held as a string, so its text passes
' through unchanged rather than being parsed.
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
    Public Class sdk_contact_t
        Implements INotifyPropertyChanged

        Private idField As Integer

        Private nameField As String

        Private numberField As String

        Private isFavouriteField As Boolean

        ''' <summary>
        ''' Order values 0, 1, 2 and 3 fix the element sequence as id, name, number, isFavourite.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property id As Integer
            Get
                Return Me.idField
            End Get
            Set(value As Integer)
                Me.idField = value
                ' The field is set before the event fires, so handlers read the updated id.
                Me.RaisePropertyChanged("id")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property name As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
                Me.RaisePropertyChanged("name")
            End Set
        End Property

        ''' <summary>
        ''' Kept as text, so leading zeros or symbols in the number are preserved as given.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=2)>
        Public Property number As String
            Get
                Return Me.numberField
            End Get
            Set(value As String)
                Me.numberField = value
                Me.RaisePropertyChanged("number")
            End Set
        End Property

        ''' <summary>
        ''' An absent element leaves the field at its default of False after deserialization.
        ''' </summary>
        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=3)>
        Public Property isFavourite As Boolean
            Get
                Return Me.isFavouriteField
            End Get
            Set(value As Boolean)
                Me.isFavouriteField = value
                Me.RaisePropertyChanged("isFavourite")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Shared by all four setters. The name passed must match the property name exactly for
        ''' bindings to react.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

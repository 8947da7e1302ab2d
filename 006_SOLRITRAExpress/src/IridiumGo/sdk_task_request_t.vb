Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    ''' <summary>
    ''' One task for the device to perform (an EnumTask value) and its options.
    ''' </summary>
    <Serializable>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_task_request_t
        Implements INotifyPropertyChanged

        Private taskIDField As Integer

        Private optionsField As sdk_generic_option_t()

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property taskID As Integer
            Get
                Return Me.taskIDField
            End Get
            Set(value As Integer)
                Me.taskIDField = value
                Me.RaisePropertyChanged("taskID")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property options As sdk_generic_option_t()
            Get
                Return Me.optionsField
            End Get
            Set(value As sdk_generic_option_t())
                Me.optionsField = value
                Me.RaisePropertyChanged("options")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace IridiumGo

    ''' <summary>
    ''' Reply to performTask: an overall error code (0 is success) and one result per task sent.
    ''' </summary>
    <Serializable>
    <DebuggerStepThrough()>
    <DesignerCategory("code")>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_task_perform_response_t
        Implements INotifyPropertyChanged

        Private errorField As Integer

        Private taskResultsField As sdk_task_response_t()

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=0)>
        Public Property [error] As Integer
            Get
                Return Me.errorField
            End Get
            Set(value As Integer)
                Me.errorField = value
                Me.RaisePropertyChanged("error")
            End Set
        End Property

        <XmlElement(Form:=XmlSchemaForm.Unqualified, Order:=1)>
        Public Property taskResults As sdk_task_response_t()
            Get
                Return Me.taskResultsField
            End Get
            Set(value As sdk_task_response_t())
                Me.taskResultsField = value
                Me.RaisePropertyChanged("taskResults")
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class
End Namespace

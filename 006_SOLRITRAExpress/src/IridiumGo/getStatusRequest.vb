Namespace IridiumGo

<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="getStatus", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class getStatusRequest
    
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public userCredentials As sdk_user_credentials_t
    
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=1),  _
     System.Xml.Serialization.XmlArrayAttribute(),  _
     System.Xml.Serialization.XmlArrayItemAttribute("requestList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
    Public request() As sdk_generic_option_t
End Class

<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="getStatusResponse", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class getStatusResponse
    
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public statusOutput As sdk_status_get_response_t
End Class

End Namespace

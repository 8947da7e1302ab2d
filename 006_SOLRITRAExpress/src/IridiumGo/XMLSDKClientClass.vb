Namespace IridiumGo

''' <summary>
''' Request message for getSettings. IsWrapped puts both body parts inside a getSettings element in
''' the sdk namespace, so WrapperName and WrapperNamespace must match the service's schema.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="getSettings", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class getSettingsRequest
    
    ''' <summary>
    ''' Namespace "" writes this part without a namespace, and Order 0 puts the credentials ahead of
    ''' the request list in the body.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public userCredentials As sdk_user_credentials_t
    
    ''' <summary>
    ''' Each array entry is written as an unqualified child element named requestList inside
    ''' reqList. IsNullable False means a Nothing entry is left out rather than written as a nil
    ''' element.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=1),  _
     System.Xml.Serialization.XmlArrayAttribute(),  _
     System.Xml.Serialization.XmlArrayItemAttribute("requestList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
    Public reqList() As sdk_configuration_tagRequest_t
    
    ''' <summary>
    ''' The unwrapped getSettings overload in sdkClient uses this constructor and then sets both
    ''' fields itself.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Stores the caller's array reference as given, so changes made to that array before the call
    ''' is sent show up in the message.
    ''' </summary>
    Public Sub New(ByVal userCredentials As sdk_user_credentials_t, ByVal reqList() As sdk_configuration_tagRequest_t)
        MyBase.New
        Me.userCredentials = userCredentials
        Me.reqList = reqList
    End Sub
End Class

''' <summary>
''' Reply message for getSettings, read from inside a getSettingsResponse wrapper element.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="getSettingsResponse", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class getSettingsResponse
    
    ''' <summary>
    ''' Single body part of the reply, and the only value the unwrapped getSettings overload
    ''' returns.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public configs As sdk_configuration_getSettings_response_t
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal configs As sdk_configuration_getSettings_response_t)
        MyBase.New
        Me.configs = configs
    End Sub
End Class

''' <summary>
''' Request message for setSettings, laid out like getSettingsRequest: credentials first, then the
''' list of changes, both inside a setSettings wrapper.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="setSettings", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class setSettingsRequest
    
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public userCredentials As sdk_user_credentials_t
    
    ''' <summary>
    ''' Entries are written as unqualified setRequests child elements, and Nothing entries are left
    ''' out.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=1),  _
     System.Xml.Serialization.XmlArrayAttribute(),  _
     System.Xml.Serialization.XmlArrayItemAttribute("setRequests", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
    Public setList() As sdk_configuration_setRequst_t
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal userCredentials As sdk_user_credentials_t, ByVal setList() As sdk_configuration_setRequst_t)
        MyBase.New
        Me.userCredentials = userCredentials
        Me.setList = setList
    End Sub
End Class

<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="setSettingsResponse", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class setSettingsResponse
    
    ''' <summary>
    ''' Name maps this field to the setSettingsResponse element on the wire. The field can therefore
    ''' be renamed freely, but the Name value must stay as the service sends it.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Name:="setSettingsResponse", Namespace:="", Order:=0)>  _
    Public setSettingsResponse1 As sdk_configuration_setSettings_response_t
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal setSettingsResponse1 As sdk_configuration_setSettings_response_t)
        MyBase.New
        Me.setSettingsResponse1 = setSettingsResponse1
    End Sub
End Class

''' <summary>
''' Request message for performTask; the tasks go in the second body part, after the credentials.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="performTask", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class performTaskRequest
    
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public userCredentials As sdk_user_credentials_t
    
    ''' <summary>
    ''' Each task is written as an element named requestList, the same item name getSettingsRequest
    ''' uses, even though this member is taskList.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=1),  _
     System.Xml.Serialization.XmlArrayAttribute(),  _
     System.Xml.Serialization.XmlArrayItemAttribute("requestList", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
    Public taskList() As sdk_task_request_t
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal userCredentials As sdk_user_credentials_t, ByVal taskList() As sdk_task_request_t)
        MyBase.New
        Me.userCredentials = userCredentials
        Me.taskList = taskList
    End Sub
End Class

''' <summary>
''' Reply message for performTask, read from inside a performTaskResponse wrapper element.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
 System.ServiceModel.MessageContractAttribute(WrapperName:="performTaskResponse", WrapperNamespace:="http://iridiumgo.lan/sdk/", IsWrapped:=true)>  _
Public Class performTaskResponse
    
    ''' <summary>
    ''' The unwrapped performTask overload returns only this part.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="", Order:=0)>  _
    Public parameters As sdk_task_perform_response_t
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal parameters As sdk_task_perform_response_t)
        MyBase.New
        Me.parameters = parameters
    End Sub
End Class

''' <summary>
''' Proxy for the sdk contract. ClientBase supplies the channel, and each method here forwards to
''' MyBase.Channel. Nothing in this class catches errors, so a failed call surfaces as an exception
''' from the channel.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class sdkClient
    Inherits System.ServiceModel.ClientBase(Of SOLRITRA_Express.IridiumGo.sdk)
    Implements SOLRITRA_Express.IridiumGo.sdk
    
    ''' <summary>
    ''' Takes the endpoint settings for the sdk contract from the application configuration file.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Selects a named endpoint element from configuration.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Uses the named endpoint's binding, but sends to the given address instead of the configured
    ''' one.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Needs no configuration file, because the binding and the address are both supplied in code.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Takes no credentials, unlike every other operation in this class.
    ''' </summary>
    Public Function getVersion() As sdk_version_t Implements sdk.getVersion
        Return MyBase.Channel.getVersion
    End Function
    
    Public Function getUserDetails(ByVal userCredentials As sdk_user_credentials_t) As sdk_user_details_response_t Implements sdk.getUserDetails
        Return MyBase.Channel.getUserDetails(userCredentials)
    End Function
    
    ''' <summary>
    ''' Message-level form that implements the contract. It is hidden from IntelliSense by default
    ''' in favour of the overload below.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function getStatus(ByVal request As getStatusRequest) As getStatusResponse Implements sdk.getStatus
        Return MyBase.Channel.getStatus(request)
    End Function
    
    ''' <summary>
    ''' Builds a getStatusRequest from the credentials and option array, sends it, and returns only
    ''' statusOutput from the reply.
    ''' </summary>
    Public Function getStatus(ByVal userCredentials As sdk_user_credentials_t, ByVal request() As sdk_generic_option_t) As sdk_status_get_response_t
        Dim inValue As getStatusRequest = New getStatusRequest
        inValue.userCredentials = userCredentials
        inValue.request = request
        ' The cast to sdk calls the interface implementation, which is the message-level getStatus
        ' above; that method in turn goes to the channel.
        Dim retVal As getStatusResponse = CType(Me,sdk).getStatus(inValue)
        Return retVal.statusOutput
    End Function
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function getSettings(ByVal request As getSettingsRequest) As getSettingsResponse Implements sdk.getSettings
        Return MyBase.Channel.getSettings(request)
    End Function
    
    ''' <summary>
    ''' Example: getSettings(creds, {tagA, tagB}) sends one getSettings message holding the
    ''' credentials and two requestList elements, then returns the configs part of
    ''' getSettingsResponse.
    ''' </summary>
    Public Function getSettings(ByVal userCredentials As sdk_user_credentials_t, ByVal reqList() As sdk_configuration_tagRequest_t) As sdk_configuration_getSettings_response_t
        Dim inValue As getSettingsRequest = New getSettingsRequest
        inValue.userCredentials = userCredentials
        inValue.reqList = reqList
        Dim retVal As getSettingsResponse = CType(Me,sdk).getSettings(inValue)
        Return retVal.configs
    End Function
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function setSettings(ByVal request As setSettingsRequest) As setSettingsResponse Implements sdk.setSettings
        Return MyBase.Channel.setSettings(request)
    End Function
    
    ''' <summary>
    ''' Same pattern as getSettings: it wraps the credentials and changes in a setSettingsRequest
    ''' and returns the reply's single part.
    ''' </summary>
    Public Function setSettings(ByVal userCredentials As sdk_user_credentials_t, ByVal setList() As sdk_configuration_setRequst_t) As sdk_configuration_setSettings_response_t
        Dim inValue As setSettingsRequest = New setSettingsRequest
        inValue.userCredentials = userCredentials
        inValue.setList = setList
        Dim retVal As setSettingsResponse = CType(Me,sdk).setSettings(inValue)
        ' The field is named setSettingsResponse1 because of the Name mapping in
        ' setSettingsResponse; on the wire it is the setSettingsResponse element.
        Return retVal.setSettingsResponse1
    End Function
    
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Public Function performTask(ByVal request As performTaskRequest) As performTaskResponse Implements sdk.performTask
        Return MyBase.Channel.performTask(request)
    End Function
    
    ''' <summary>
    ''' Wraps the task array in a performTaskRequest and returns the parameters part of the reply.
    ''' </summary>
    Public Function performTask(ByVal userCredentials As sdk_user_credentials_t, ByVal taskList() As sdk_task_request_t) As sdk_task_perform_response_t
        Dim inValue As performTaskRequest = New performTaskRequest
        inValue.userCredentials = userCredentials
        inValue.taskList = taskList
        Dim retVal As performTaskResponse = CType(Me,sdk).performTask(inValue)
        Return retVal.parameters
    End Function
    
    ''' <summary>
    ''' The remaining operations are not message contracts, so their arguments go to the channel as
    ''' separate parameters, with no extra request class.
    ''' </summary>
    Public Function getUserList(ByVal userCredentials As sdk_user_credentials_t) As sdk_user_getList_Response_t Implements sdk.getUserList
        Return MyBase.Channel.getUserList(userCredentials)
    End Function
    
    Public Function addModifyUser(ByVal userCredentials As sdk_user_credentials_t, ByVal user As sdk_user_t) As sdk_user_add_modify_remove_Response_t Implements sdk.addModifyUser
        Return MyBase.Channel.addModifyUser(userCredentials, user)
    End Function
    
    Public Function removeUser(ByVal userCredentials As sdk_user_credentials_t, ByVal userName As String) As sdk_user_add_modify_remove_Response_t Implements sdk.removeUser
        Return MyBase.Channel.removeUser(userCredentials, userName)
    End Function
    
    Public Function getContactList(ByVal userCredentials As sdk_user_credentials_t) As sdk_contacts_getList_Response_t Implements sdk.getContactList
        Return MyBase.Channel.getContactList(userCredentials)
    End Function
    
    ''' <summary>
    ''' The new contact's fields travel as separate parameters rather than as an sdk_contact_t,
    ''' whereas modifyContact sends a whole contact object.
    ''' </summary>
    Public Function addNewContact(ByVal userCredentials As sdk_user_credentials_t, ByVal name As String, ByVal number As String, ByVal isFavourite As Boolean) As sdk_contact_add_modify_remove_Response_t Implements sdk.addNewContact
        Return MyBase.Channel.addNewContact(userCredentials, name, number, isFavourite)
    End Function
    
    Public Function modifyContact(ByVal userCredentials As sdk_user_credentials_t, ByVal contact As sdk_contact_t) As sdk_contact_add_modify_remove_Response_t Implements sdk.modifyContact
        Return MyBase.Channel.modifyContact(userCredentials, contact)
    End Function
    
    ''' <summary>
    ''' Contacts are removed by integer ID, while removeUser identifies a user by name.
    ''' </summary>
    Public Function removeContact(ByVal userCredentials As sdk_user_credentials_t, ByVal contactID As Integer) As sdk_contact_add_modify_remove_Response_t Implements sdk.removeContact
        Return MyBase.Channel.removeContact(userCredentials, contactID)
    End Function
End Class
End Namespace

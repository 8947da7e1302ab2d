' Describes to WCF the SOAP interface of a networked device, so a client or channel factory built
' from it can read version, status and settings, change settings, run tasks, and manage users and
' contacts. Each method is bound to one SOAP action, and requests and replies are written and read
' with XmlSerializer. Two call shapes are mixed. Rpc-style methods send credentials and plain
' values as separate named parts. getStatus, getSettings, setSettings and performTask instead pass
' one request object and get back one response object. Every user and contact method takes the
' credentials object as its first argument.
Option Strict Off
Option Explicit On

Imports System.ServiceModel

Namespace IridiumGo
    ''' <summary>
    ''' Changing ConfigurationName breaks the match with the endpoint config. Action URIs must match
    ''' what the device expects. ReplyAction "*" accepts a reply with any action.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://iridiumgo.lan/sdk/", ConfigurationName:="IridiumGo.sdk")>  _
    Public Interface sdk
        
        ''' <summary>
        ''' Rpc style sends the arguments as named parts. MessageParameter sets the XML name of the
        ''' returned element, so renaming it breaks reading the reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/getVersion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function getVersion() As <System.ServiceModel.MessageParameterAttribute(Name:="versionNumber")> sdk_version_t
        
        ''' <summary>
        ''' In Rpc style the parameter name userCredentials becomes the name of the part on the
        ''' wire, so renaming the parameter changes the request the device receives. The reply is
        ''' read from an element named login and deserialized into sdk_user_details_response_t.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/getUserDetails", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function getUserDetails(ByVal userCredentials As sdk_user_credentials_t) As <System.ServiceModel.MessageParameterAttribute(Name:="login")> sdk_user_details_response_t
        
        ''' <summary>
        ''' Without Rpc style, each call takes and returns a single wrapper message type. Parameters
        ''' belong in the request class, not in this signature.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/getStatus", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function getStatus(ByVal request As getStatusRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="statusOutput")> getStatusResponse
        
        ''' <summary>
        ''' Reads device settings through the getSettingsRequest wrapper. Its reply type,
        ''' getSettingsResponse, is separate from setSettingsResponse, so results from reading and
        ''' writing are handled through different classes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/getSettings", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function getSettings(ByVal request As getSettingsRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="configs")> getSettingsResponse
        
        ''' <summary>
        ''' Writes settings through its own setSettingsRequest wrapper, using the same document
        ''' style and fault handling as getSettings. A change to what gets sent belongs in the
        ''' request class, not in this signature.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/setSettings", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function setSettings(ByVal request As setSettingsRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="setSettingsResponse")> setSettingsResponse
        
        ''' <summary>
        ''' Asks the device to run a task. The performTaskRequest wrapper defines what is sent, and
        ''' performTaskResponse is read from an element named parameters.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/performTask", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function performTask(ByVal request As performTaskRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="parameters")> performTaskResponse
        
        ''' <summary>
        ''' Has the same single-credentials Rpc shape as getUserDetails, but returns
        ''' sdk_user_getList_Response_t from an element named getUserListResponse, so the two calls
        ''' cannot share a result type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/getUserList", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function getUserList(ByVal userCredentials As sdk_user_credentials_t) As <System.ServiceModel.MessageParameterAttribute(Name:="getUserListResponse")> sdk_user_getList_Response_t
        
        ''' <summary>
        ''' The credentials go with every user and contact call. No login session is kept between
        ''' calls.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/addModifyUser", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function addModifyUser(ByVal userCredentials As sdk_user_credentials_t, ByVal user As sdk_user_t) As <System.ServiceModel.MessageParameterAttribute(Name:="addModifyUserResponse")> sdk_user_add_modify_remove_Response_t
        
        ''' <summary>
        ''' Identifies the user only by the userName string, while addModifyUser sends a whole
        ''' sdk_user_t. Both return sdk_user_add_modify_remove_Response_t, so their outcomes can be
        ''' checked with the same code.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/removeUser", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function removeUser(ByVal userCredentials As sdk_user_credentials_t, ByVal userName As String) As <System.ServiceModel.MessageParameterAttribute(Name:="removeUserResponse")> sdk_user_add_modify_remove_Response_t
        
        ''' <summary>
        ''' The reply element is named contactList. Its contents are deserialized into
        ''' sdk_contacts_getList_Response_t, which is a different type from the user list result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/getContactList", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function getContactList(ByVal userCredentials As sdk_user_credentials_t) As <System.ServiceModel.MessageParameterAttribute(Name:="contactList")> sdk_contacts_getList_Response_t
        
        ''' <summary>
        ''' Sends name, number and isFavourite as three separate Rpc parts, while modifyContact
        ''' sends one sdk_contact_t. Each parameter name is a part name on the wire, so the
        ''' parameters must keep their names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/addNewContact", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function addNewContact(ByVal userCredentials As sdk_user_credentials_t, ByVal name As String, ByVal number As String, ByVal isFavourite As Boolean) As <System.ServiceModel.MessageParameterAttribute(Name:="addContactResult")> sdk_contact_add_modify_remove_Response_t
        
        ''' <summary>
        ''' No MessageParameter here, so the returned element takes the default name built from the
        ''' operation name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/modifyContact", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function modifyContact(ByVal userCredentials As sdk_user_credentials_t, ByVal contact As sdk_contact_t) As sdk_contact_add_modify_remove_Response_t
        
        ''' <summary>
        ''' Identifies the contact by an Integer contactID, while removeUser identifies a user by
        ''' name. The call shares sdk_contact_add_modify_remove_Response_t with addNewContact and
        ''' modifyContact, so all three contact changes report their results in the same shape.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://iridiumgo.lan/sdk/removeContact", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true)>  _
        Function removeContact(ByVal userCredentials As sdk_user_credentials_t, ByVal contactID As Integer) As sdk_contact_add_modify_remove_Response_t
        
    End Interface
End Namespace

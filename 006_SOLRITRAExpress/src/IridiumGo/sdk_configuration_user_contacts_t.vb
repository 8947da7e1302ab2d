Imports System
Imports System.Xml.Serialization

Namespace IridiumGo

    ' The user, contact-list and configuration types of the device's service contract (sdk.vb).
    ' Nothing in the program reads or fills their fields, so they carry none.

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_user_details_response_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_user_getList_Response_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_user_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_user_add_modify_remove_Response_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_contacts_getList_Response_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_configuration_tagRequest_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_configuration_getSettings_response_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_configuration_setRequst_t
    End Class

    <Serializable>
    <XmlType(Namespace:="http://iridiumgo.lan/sdk/")>
    Public Class sdk_configuration_setSettings_response_t
    End Class

End Namespace

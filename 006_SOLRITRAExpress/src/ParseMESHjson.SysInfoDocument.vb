' Newtonsoft.Json model of a mesh node's system-information JSON document. Each JsonProperty
' attribute maps a snake_case key to a property. SysInfoDocument is the root, and the nested
' objects and arrays deserialize into the smaller classes and lists below. Any key that is absent
' leaves its property as Nothing. Nullable numeric and boolean fields keep "missing" distinct from
' zero or False.
Imports Newtonsoft.Json

Public NotInheritable Class SysInfoDocument
    <JsonProperty("api_version")>
    Public Property ApiVersion As String

    <JsonProperty("node")>
    Public Property Node As String

    <JsonProperty("node_details")>
    Public Property NodeDetails As NodeDetails

    <JsonProperty("tunnels")>
    Public Property Tunnels As Tunnels

    ''' <summary>
    ''' Lat and Lon are Nullable, so a node that reports no position gives Nothing rather than the
    ''' valid coordinate 0, 0.
    ''' </summary>
    <JsonProperty("lat")>
    Public Property Lat As System.Nullable(Of Double)

    <JsonProperty("lon")>
    Public Property Lon As System.Nullable(Of Double)

    <JsonProperty("gridsquare")>
    Public Property GridSquare As String

    <JsonProperty("meshrf")>
    Public Property MeshRf As MeshRf

    <JsonProperty("sysinfo")>
    Public Property SysInfo As SystemInfo

    ''' <summary>
    ''' Interfaces and Services stay Nothing when the key is absent and become an empty list for [],
    ''' so callers must handle both cases.
    ''' </summary>
    <JsonProperty("interfaces")>
    Public Property Interfaces As List(Of NetInterface)

    <JsonProperty("services")>
    Public Property Services As List(Of Service)

End Class

Public NotInheritable Class NodeDetails
    <JsonProperty("model")>
    Public Property Model As String

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("board_id")>
    Public Property BoardId As String

    <JsonProperty("firmware_mfg")>
    Public Property FirmwareMfg As String

    <JsonProperty("firmware_version")>
    Public Property FirmwareVersion As String

    ''' <summary>
    ''' Nullable, so Nothing means the node did not report this flag, while False means it reported
    ''' that it is not a gateway.
    ''' </summary>
    <JsonProperty("mesh_gateway")>
    Public Property MeshGateway As System.Nullable(Of Boolean)

    <JsonProperty("mesh_supernode")>
    Public Property MeshSupernode As System.Nullable(Of Boolean)

End Class

Public NotInheritable Class Tunnels
    ''' <summary>
    ''' Nothing means the key was missing, and 0 means it was reported with no active tunnels.
    ''' </summary>
    <JsonProperty("active_tunnel_count")>
    Public Property ActiveTunnelCount As System.Nullable(Of Integer)

End Class

Public NotInheritable Class MeshRf
    <JsonProperty("status")>
    Public Property Status As String

End Class

Public NotInheritable Class SystemInfo
    ''' <summary>
    ''' Uptime and free memory are kept as the strings the node sends; no unit conversion happens
    ''' here.
    ''' </summary>
    <JsonProperty("uptime")>
    Public Property Uptime As String

    ''' <summary>
    ''' Filled from a JSON array of numbers in array order; for example, [0.12, 0.30, 0.05] gives
    ''' three elements, with Loads(0) = 0.12.
    ''' </summary>
    <JsonProperty("loads")>
    Public Property Loads As List(Of Double)

    <JsonProperty("freememory")>
    Public Property FreeMemory As String

End Class

Public NotInheritable Class NetInterface
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("mac")>
    Public Property Mac As String

    <JsonProperty("ip")>
    Public Property Ip As String

End Class

Public NotInheritable Class Service
    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("ip")>
    Public Property Ip As String

    <JsonProperty("link")>
    Public Property Link As String

    <JsonProperty("protocol")>
    Public Property Protocol As String

End Class

Imports Newtonsoft.Json

Public Class ParseMESHjson
    ''' <summary>
    ''' Error text of the latest parse; empty after a success.
    ''' </summary>
    Private strLastError As String
    Private Const intMaximumJsonDepth As Integer = 16

    Public Function ParseSysinfoJson(strJson As String) As SysInfoDocument

        strLastError = ""

        ' Matches only a colon followed by one space, so "mesh_gateway": "1" becomes true but
        ' "mesh_gateway":"1" stays a string.
        strJson = strJson.Replace("""mesh_gateway"": ""0""", """mesh_gateway"": false").Replace("""mesh_gateway"": ""1""", """mesh_gateway"": true").Replace("""mesh_supernode"": ""0""", """mesh_supernode"": false").Replace("""mesh_supernode"": ""1""", """mesh_supernode"": true")
        Try
            Dim settings As New JsonSerializerSettings
            settings.MaxDepth = intMaximumJsonDepth
            ' Trailing text after the JSON value, or nesting deeper than 16 levels, makes
            ' deserialization throw.
            settings.CheckAdditionalContent = True
            Dim Document As SysInfoDocument = JsonConvert.DeserializeObject(Of SysInfoDocument)(strJson, settings)
            ' Fills missing sections so callers need no Nothing checks; a literal null input
            ' leaves Document as Nothing, so this line throws into the Catch.
            If Document.Interfaces Is Nothing Then Document.Interfaces = New List(Of NetInterface)
            If Document.Services Is Nothing Then Document.Services = New List(Of Service)
            If Document.SysInfo Is Nothing Then Document.SysInfo = New SystemInfo With {
                .Loads = New List(Of Double)
            }
            If Document.NodeDetails Is Nothing Then Document.NodeDetails = New NodeDetails
            If Document.Tunnels Is Nothing Then Document.Tunnels = New Tunnels
            If Document.MeshRf Is Nothing Then Document.MeshRf = New MeshRf
            Return Document
        Catch ex As Exception
            ' The caller gets Nothing here and reads the reason through LastError.
            strLastError = Err.Description
            Return Nothing
        End Try

    End Function
    Public Function LastError() As String

        Return strLastError

    End Function


End Class

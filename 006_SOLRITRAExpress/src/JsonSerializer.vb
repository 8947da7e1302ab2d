' Converts reference-type objects to and from JSON text with DataContractJsonSerializer, using
' UTF-8 bytes in a memory stream in between; each shared call builds its own serializer, so no
' state is shared.
Imports System.Runtime.Serialization.Json
Imports System.IO
Imports System.Text

Public NotInheritable Class JsonSerializer(Of T As Class)
    Public Shared Function Serialize(ByVal instance As T) As String
        Dim serializer As New DataContractJsonSerializer(GetType(T))
        Using s As New MemoryStream()
            serializer.WriteObject(s, instance)
            Return Encoding.UTF8.GetString(s.ToArray())
        End Using
    End Function

    Public Shared Function DeSerialize(ByVal json As String) As T
        Using s As New MemoryStream(Encoding.UTF8.GetBytes(json))
            Dim serializer As New DataContractJsonSerializer(GetType(T))
            ' TryCast yields Nothing rather than throwing when the read object is not a T.
            Return TryCast(serializer.ReadObject(s), T)
        End Using
    End Function
End Class

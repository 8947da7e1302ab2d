Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Json
Imports System.Net


''' <summary>
''' Convert between text-based enums and number-based enums for JSON requests or responses.
''' In JSON, enum values are represented as numbers, while text enums give a clearer
''' self-documentation. Basically, { "PropertyName" : "TextEnumPropertyValue" } is changed into
''' { "PropertyName" : "1" } such that e.g. 1 represents TextEnumPropertyValue
''' </summary>
Public Class JsonEnum
    ''' <summary>
    ''' name of the JSON property for which enum devolution should be
    ''' applied
    ''' </summary>
    Private strItemName As String = ""

    ''' <summary>
    ''' Dictionary holding the enum values and their respective JSON items
    ''' </summary>
    Private dicEnum As Dictionary(Of String, String)

    ''' <summary>
    ''' Initiates a new class instance with a JSON item to be modified
    ''' </summary>
    ''' <param name="strItemNameArg">name of the JSON property for which enum devolution should be
    ''' applied</param>
    Public Sub New(strItemNameArg As String)
        strItemName = strItemNameArg
        dicEnum = New Dictionary(Of String, String)()
    End Sub

    ''' <summary>
    ''' Adds a JSON text entry to the list
    ''' </summary>
    ''' <param name="strEnumItem">the text to be modified</param>
    ''' <param name="strEnumValue">the value to replace the text with; when empty, the
    ''' sequence number of the entry is used</param>
    ''' <remarks>definitions MUST be entered in the order of the enums.
    ''' Without an explicit value, the first entry gets 1, the second entry 2, etc.
    ''' "Unknown" or "All" entries that do not fit with the sequence logic should be given
    ''' an explicit value such as -1</remarks>
    Public Sub Add(strEnumItem As String, Optional strEnumValue As String = "")
        If strEnumValue = "" Then
            ' Count includes entries with explicit values, so Add("All", "-1") followed by
            ' Add("Low") gives Low the value 2. Adding the same text twice throws, because the
            ' dictionary keys must be unique.
            dicEnum.Add(strEnumItem, (dicEnum.Count + 1).ToString())
        Else
            dicEnum.Add(strEnumItem, strEnumValue)
        End If
    End Sub

    ''' <summary>
    ''' Converts the text responses in a JSON string to an enum string
    ''' </summary>
    ''' <param name="strInput">the string to convert</param>
    ''' <returns>the converted string for serialization</returns>
    Public Function Convert(strInput As String) As String
        Dim stbReturn = New StringBuilder()
        Dim blnFirst = True
        ' Splitting on commas also cuts values that contain commas, but each piece is rejoined
        ' with a comma below, so the text is otherwise unchanged.
        For Each strItem In strInput.Split(","C)
            Dim strSegment() As String = strItem.Split(":"C)
            ' the produced item may contain a drive, so take it as a whole.
            ' i.e. don't split over ":"
            If strItemName = "" OrElse strSegment(0).Contains(ChrW(34) & strItemName & ChrW(34)) Then
                For Each kvpEnum In dicEnum
                    ' Only quoted text matches, and the number stays quoted. With Add("Low") and
                    ' Add("High"), "Level":"High" becomes "Level":"2".
                    strItem = strItem.Replace(ChrW(34) & kvpEnum.Key & ChrW(34), ChrW(34) & kvpEnum.Value & ChrW(34))
                Next
            End If
            If blnFirst Then
                stbReturn.Append(strItem)
                blnFirst = False
            Else
                stbReturn.Append("," + strItem)
            End If

        Next
        Return stbReturn.ToString()
    End Function


End Class

''' <summary>
''' The actual JSON serializer/deserializer class
''' </summary>
''' <typeparam name="T">The specific JSON serialization class to instantiate</typeparam>
''' <remarks>All required JSON classes are in CatalogServices.vb</remarks>
Public NotInheritable Class JsonSerializer(Of T As Class)

    ''' <summary>
    ''' Serializes the provided instance of a JSON class into a string
    ''' </summary>
    ''' <param name="instance">an instance of the specific JSON class to work with</param>
    ''' <returns>a JSON formatted string version of the user's class instance</returns>
    ''' <remarks>The class instances are defined in the CatalogServices.vb file</remarks>
    Public Shared Function Serialize(instance As T) As String
        Dim serializer As New DataContractJsonSerializer(GetType(T))
        Dim strReturn As String

        Using ms = New MemoryStream()
            serializer.WriteObject(ms, instance)

            ' Serialize and DeSerialize both use Encoding.UTF8, so a change to one must be
            ' matched in the other.
            strReturn = Encoding.UTF8.GetString(ms.ToArray())
        End Using

        Return strReturn
    End Function

    ''' <summary>
    ''' Deserializes a JSON text string to the class specified
    ''' </summary>
    ''' <param name="json">the string to deserialize</param>
    ''' <returns>a specific instance of the requested class type (such as ProductCatalog)</returns>
    ''' <remarks>The class instances are defined in the CatalogServices.vb file</remarks>
    Public Shared Function DeSerialize(json As String) As T
        Dim objReturn As T

        Using ms = New MemoryStream(Encoding.UTF8.GetBytes(json))
            Dim serializer = New DataContractJsonSerializer(GetType(T))
            ' TryCast returns Nothing when the result is not of type T.
            objReturn = TryCast(serializer.ReadObject(ms), T)
        End Using

        Return objReturn
    End Function

End Class

Public Class ParamEntry
    Public strParam, strValue As String
End Class

''' <summary>
''' Parameters keep the order they were added in. Duplicate names are not checked.
''' </summary>
Public Class ParamList
    Public lstParams As List(Of ParamEntry)

    Public Sub New(Optional strCallsign As String = "", Optional strAccessCode As String = "")
        lstParams = New List(Of ParamEntry)

        ' The callsign is sent twice, as Requester and as Callsign. An empty callsign adds neither
        ' entry.
        If Not strCallsign = "" Then
            Add("Requester", strCallsign)
            Add("Callsign", strCallsign)
        End If

        If Not strAccessCode = "" Then
            Add("WebServiceAccessCode", strAccessCode)
        End If

    End Sub

    Public Sub Add(strParamName As String, strParamValue As String)
        Dim pmeNew As New ParamEntry
        pmeNew.strParam = strParamName
        pmeNew.strValue = strParamValue
        lstParams.Add(pmeNew)
    End Sub

End Class

Public Class WebClientExtended
    Inherits WebClient

    Public Property Timeout() As Integer

    Protected Overrides Function GetWebRequest(address As System.Uri) As System.Net.WebRequest
        Dim objRequest As WebRequest = MyBase.GetWebRequest(address)
        ' When set, the value is in milliseconds and is copied onto every request this client creates,
        ' replacing the request's own default.
        If Timeout <> 0 Then
            objRequest.Timeout = Timeout
        End If
        Return objRequest
    End Function

End Class

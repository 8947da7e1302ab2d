Option Compare Text

Imports System.IO
Imports Newtonsoft.Json.Linq

' Globals members that ask the message server's web services directly. Each request is the same
' query the program otherwise sends by radio to INQUIRY (subject CMSWEBSVC), made here with an HTTP
' GET below the interop object's WebServicesURL.
Partial Public Module Globals

    ' The JSON answer to strQuery, or Nothing with the reason in strError
    Private Function WebServiceQuery(strQuery As String, ByRef strError As String) As JObject
        strError = ""
        Try
            Using objClient As New Net.WebClient
                Dim objAnswer As JObject = JObject.Parse(objClient.DownloadString(objSELSALORInterop.WebServicesURL.TrimEnd("/"c) & strQuery))
                Dim objStatus As JToken = objAnswer("ResponseStatus")
                If objStatus IsNot Nothing AndAlso objStatus.Type = JTokenType.Object AndAlso CStr(objStatus("ErrorCode")) <> "" Then
                    strError = CStr(objStatus("Message"))
                    If strError = "" Then strError = CStr(objStatus("ErrorCode"))
                    Return Nothing
                End If
                Return objAnswer
            End Using
        Catch ex As Exception
            strError = ex.Message
            Return Nothing
        End Try
    End Function

    Private Function QueryValue(strValue As String) As String
        Return Uri.EscapeDataString(If(strValue, ""))
    End Function

    Public Function FastInternetCheck(strCaller As String, blnForce As Boolean) As Boolean
        Return objSELSALORInterop IsNot Nothing AndAlso objSELSALORInterop.HaveInternetConnection(strCaller, blnForce)
    End Function

    ' The gateway channels in the frequency range that run one of strModes for one of strServiceCodes; Nothing if the download fails
    Public Function GetChannelsList(intFrequencyMinimum As Integer, intFrequencyMaximum As Integer, strServiceCodes As String, strModes As String) As List(Of TortatraServiceClasses.GatewayChannelReportRecord)
        Try
            Using objClient As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                Dim strJson As String = objClient.DownloadString(objSELSALORInterop.WebServicesURL.TrimEnd("/"c) & "/gateway/channel/report?format=json&key=" & QueryValue(strWebServiceKey) &
                    "&ServiceCodes=" & QueryValue(CleanServiceCodes(strServiceCodes, True)) & "&FrequencyMinimum=" & intFrequencyMinimum.ToString &
                    "&FrequencyMaximum=" & intFrequencyMaximum.ToString & "&Modes=" & QueryValue(strModes))
                Return objSELSALORInterop.DecodeChannelReport(strJson)
            End Using
        Catch ex As Exception
            Exceptions("[GetChannelsList] " & ex.Message, False)
            Return Nothing
        End Try
    End Function

    ' Replaces the message pickup stations registered for strCallsign with lstMPS; returns "" or the error
    Public Function RegisterMPS(lstMPS As List(Of String), strCallsign As String, strPassword As String) As String
        Dim strError As String = ""
        Dim strAccount As String = "?format=json&requester=" & QueryValue(strCallsign) & "&callsign=" & QueryValue(strCallsign) &
            "&password=" & QueryValue(strPassword) & "&key=" & QueryValue(strWebServiceKey)
        If WebServiceQuery("/mps/delete" & strAccount, strError) Is Nothing Then Return "Unable to remove the pickup stations of " & strCallsign & ": " & strError
        For Each strMPS As String In lstMPS
            If strMPS = "" Then Continue For
            If WebServiceQuery("/mps/add" & strAccount & "&MpsCallsign=" & QueryValue(strMPS), strError) Is Nothing Then
                Return "Unable to register " & strMPS & " for " & strCallsign & ": " & strError
            End If
        Next
        Return ""
    End Function

    ' Every registered message pickup station, with the number of users that chose it and, where
    ' MPS Available.dat knows it, its grid square
    Public Function GetAllMPS() As SortedDictionary(Of String, MPSinfo)
        Dim dicMPS As New SortedDictionary(Of String, MPSinfo)
        Dim strError As String = ""
        Dim objAnswer As JObject = WebServiceQuery("/mps/list?format=json&requester=" & QueryValue(GetBaseCallsign(strMyCallsign)) & "&key=" & QueryValue(strWebServiceKey), strError)
        If objAnswer Is Nothing Then
            Exceptions("[GetAllMPS] " & strError, False)
            Return dicMPS
        End If
        Dim dicAvailable As SortedDictionary(Of String, MPSinfo) = LoadAvailableMPS()
        For Each objRecord As JToken In If(objAnswer("MpsList"), New JArray)
            Dim strMPS As String = CStr(objRecord("MpsCallsign"))
            If String.IsNullOrEmpty(strMPS) Then Continue For
            If Not dicMPS.ContainsKey(strMPS) Then
                Dim objMPS As New MPSinfo With {.strCallsign = strMPS}
                If dicAvailable.ContainsKey(strMPS) Then objMPS.strGridSquare = dicAvailable(strMPS).strGridSquare
                dicMPS.Add(strMPS, objMPS)
            End If
            dicMPS(strMPS).intNumUsers += 1
        Next
        Return dicMPS
    End Function

    ' Rewrites MPS Available.dat (one callsign a line) from the hybrid stations the server lists; returns "" or the error
    Public Function UpdateMPSListViaInternet() As String
        Dim strError As String = ""
        Dim objAnswer As JObject = WebServiceQuery("/hybirdStation/list?format=json&key=" & QueryValue(strWebServiceKey), strError)
        If objAnswer Is Nothing Then Return "Unable to get the list of pickup stations: " & strError
        Dim sbdList As New Text.StringBuilder
        For Each objRecord As JToken In If(objAnswer("HybirdList"), New JArray)
            If CStr(objRecord("Callsign")) <> "" Then sbdList.Append(CStr(objRecord("Callsign")) & vbCrLf)
        Next
        Try
            File.WriteAllText(strDataDirectory & "MPS Available.dat", sbdList.ToString)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ' Rewrites SELSALOR Catalog.txt (the CATEGORY line, then category, inquiry id, subject, size and date in the fixed
    ' columns the catalog dialog reads, as the catalog update by radio writes it) from the server's inquiry catalog; returns "" or the error
    Public Function UpdateCatalogListViaInternet() As String
        Dim strError As String = ""
        Dim objAnswer As JObject = WebServiceQuery("/inquiries/catalog?format=json&key=" & QueryValue(strWebServiceKey), strError)
        If objAnswer Is Nothing Then Return "Unable to get the catalog: " & strError
        Dim strColumns As String = "{0,-12} {1,-16}{2,-62}{3,-8}{4,-10}"
        Dim sbdCatalog As New Text.StringBuilder(String.Format(strColumns, "CATEGORY", "INQUIRY", "DESCRIPTION", "SIZE", "DATE") & vbCrLf)
        For Each objRecord As JToken In If(objAnswer("Inquiries"), New JArray)
            sbdCatalog.Append(String.Format(strColumns, Left(CStr(objRecord("Category")), 12), Left(CStr(objRecord("InquiryId")), 16), Left(CStr(objRecord("Subject")), 62),
                CStr(objRecord("SizeEstimate")), CDate(objRecord("Timestamp")).ToString("yyyy/MM/dd")) & vbCrLf)
        Next
        Dim strCatalog As String = ""
        strError = CleanCatalogUpdateMessage(sbdCatalog.ToString, strCatalog, 0, 0)
        If strError <> "" Then Return strError
        Try
            File.WriteAllText(strDataDirectory & "SELSALOR Catalog.txt", strCatalog)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

End Module

' Stand-in for the message server's web services (an outside server that can't be had): an HTTP
' server on 127.0.0.1 that answers the routes the program calls with JSON, using the request and
' response classes of tortatra.cms.dto. Accounts, passwords, parameters, pickup stations and the
' records posted are kept in memory for the run; update files are served from a folder it is given,
' which also holds the gateway channels, hybrid stations and inquiry catalog it lists.
' Start: mono WebServices.exe [port, default 8085] [update folder]
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Threading
Imports tortatra.cms.dto

Public Module WebServices

    Private ReadOnly dicPasswords As New Dictionary(Of String, String)
    Private ReadOnly lstTactical As New HashSet(Of String)
    Private ReadOnly lstLockedOut As New HashSet(Of String)
    Private ReadOnly dicRecoveryEmail As New Dictionary(Of String, String)
    Private ReadOnly dicSysops As New Dictionary(Of String, SysopAdd)
    Private ReadOnly lstParams As New List(Of ParamRecord)
    Private ReadOnly lstMPS As New List(Of MessagePickupStationRecord)
    Private ReadOnly lstSessions As New List(Of SessionRecordAdd)
    Private ReadOnly lstTraffic As New List(Of String)
    Private strUpdateFolder As String = ""

    Sub Main(strArgs() As String)
        Dim objListener As HttpListener = Start(If(strArgs.Length > 0, CInt(strArgs(0)), 8085), If(strArgs.Length > 1, strArgs(1), ""))
        Console.WriteLine("Web services stand-in listening on " & objListener.Prefixes.First)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts answering on http://127.0.0.1:port/ in a background thread.
    ''' </summary>
    Public Function Start(intPort As Integer, strFolder As String) As HttpListener
        strUpdateFolder = strFolder
        Dim objListener As New HttpListener
        objListener.Prefixes.Add("http://127.0.0.1:" & intPort.ToString & "/")
        objListener.Start()
        Dim thrListen As New Thread(Sub() Listen(objListener)) With {.IsBackground = True}
        thrListen.Start()
        Return objListener
    End Function

    Private Sub Listen(objListener As HttpListener)
        While objListener.IsListening
            Dim objContext As HttpListenerContext
            Try
                objContext = objListener.GetContext()
            Catch
                Return
            End Try
            Try
                Answer(objContext)
            Catch ex As Exception
                Console.WriteLine(objContext.Request.Url.AbsolutePath & ": " & ex.Message)
                objContext.Response.StatusCode = 500
            End Try
            objContext.Response.Close()
        End While
    End Sub

    Private Sub Answer(objContext As HttpListenerContext)
        Dim strPath As String = objContext.Request.Url.AbsolutePath
        If strPath.StartsWith("/autoupdate/") Then
            ServeUpdate(objContext, Uri.UnescapeDataString(strPath.Substring("/autoupdate/".Length)))
            Return
        End If
        If strPath = "/gateway/channel/report" Then
            ReportChannels(objContext)
            Return
        End If
        Dim strBody As String
        Using objReader As New StreamReader(objContext.Request.InputStream, Encoding.UTF8)
            strBody = objReader.ReadToEnd
        End Using
        Console.WriteLine(strPath & " " & strBody)

        Dim objResponse As WebServiceResponse
        Select Case strPath
            Case "/ping"
                objResponse = New PingResponse With {.SiteName = "stand-in"}
            Case "/account/exists"
                objResponse = New AccountExistsResponse With {.CallsignExists = dicPasswords.ContainsKey(Key(Read(Of AccountExists)(strBody).Callsign))}
            Case "/account/add"
                Dim objRequest = Read(Of AccountAdd)(strBody)
                If dicPasswords.ContainsKey(Key(objRequest.Callsign)) Then
                    objResponse = Fail("The account " & objRequest.Callsign & " already exists.")
                Else
                    dicPasswords(Key(objRequest.Callsign)) = objRequest.Password
                    objResponse = New AccountAddResponse
                End If
            Case "/account/tactical/add"
                Dim strAccount As String = Key(Read(Of AccountTacticalAdd)(strBody).TacticalAccount)
                If dicPasswords.ContainsKey(strAccount) Then
                    objResponse = Fail("The account " & strAccount & " already exists.")
                Else
                    dicPasswords(strAccount) = ""
                    lstTactical.Add(strAccount)
                    objResponse = New WebServiceResponse
                End If
            Case "/account/tactical/exists"
                objResponse = New AccountTacticalExistsResponse With {.Tactical = lstTactical.Contains(Key(Read(Of AccountTacticalExists)(strBody).TacticalAccount))}
            Case "/account/settings/get"
                Dim strCallsign As String = Key(Read(Of AccountSettingsGet)(strBody).Callsign)
                If Not dicPasswords.ContainsKey(strCallsign) Then
                    objResponse = Fail("No account " & strCallsign & ".")
                Else
                    objResponse = New AccountSettingsGetResponse With {.Callsign = strCallsign, .Password = dicPasswords(strCallsign),
                        .RecoveryEmail = If(dicRecoveryEmail.ContainsKey(strCallsign), dicRecoveryEmail(strCallsign), ""),
                        .LockedOut = lstLockedOut.Contains(strCallsign), .Tactical = lstTactical.Contains(strCallsign)}
                End If
            Case "/account/lockedOut/get"
                objResponse = New AccountLockedOutGetResponse With {.LockedOut = lstLockedOut.Contains(Key(Read(Of AccountLockedOutGet)(strBody).Callsign))}
            Case "/account/lockedOut/set"
                Dim objRequest = Read(Of AccountLockedOutSet)(strBody)
                If objRequest.LockedOut Then lstLockedOut.Add(Key(objRequest.Callsign)) Else lstLockedOut.Remove(Key(objRequest.Callsign))
                objResponse = New WebServiceResponse
            Case "/account/password/validate"
                Dim objRequest = Read(Of AccountPasswordValidate)(strBody)
                Dim strPassword As String = Nothing
                objResponse = New AccountPasswordValidateResponse With {
                    .IsValid = dicPasswords.TryGetValue(Key(objRequest.Callsign), strPassword) AndAlso strPassword = objRequest.Password}
            Case "/account/password/change"
                Dim objRequest = Read(Of AccountPasswordChange)(strBody)
                Dim strPassword As String = Nothing
                If Not dicPasswords.TryGetValue(Key(objRequest.Callsign), strPassword) Then
                    objResponse = Fail("No account " & objRequest.Callsign & ".")
                ElseIf If(strPassword, "") <> If(objRequest.OldPassword, "") Then
                    objResponse = Fail("The old password for " & objRequest.Callsign & " is not correct.")
                Else
                    dicPasswords(Key(objRequest.Callsign)) = objRequest.NewPassword
                    objResponse = New AccountPasswordChangeResponse
                End If
            Case "/account/password/recovery/email/set"
                Dim objRequest = Read(Of AccountPasswordRecoveryEmailSet)(strBody)
                dicRecoveryEmail(Key(objRequest.Callsign)) = objRequest.RecoveryEmail
                objResponse = New AccountPasswordRecoveryEmailSetResponse
            Case "/sysop/add"
                Dim objRequest = Read(Of SysopAdd)(strBody)
                dicSysops(Key(objRequest.Callsign)) = objRequest
                objResponse = New SysopAddResponse
            Case "/radioNetwork/params/get"
                Dim objRequest = Read(Of RadioNetworkParamsGet)(strBody)
                objResponse = New RadioNetworkParamsGetResponse With {
                    .ParamList = lstParams.Where(Function(p) p.Callsign = Key(objRequest.Callsign) AndAlso p.Param = objRequest.Param).ToList}
            Case "/radioNetwork/params/add"
                Dim objRequest = Read(Of RadioNetworkParamsAdd)(strBody)
                lstParams.RemoveAll(Function(p) p.Callsign = Key(objRequest.Callsign) AndAlso p.Param = objRequest.Param)
                lstParams.Add(New ParamRecord With {.Timestamp = Date.UtcNow, .Callsign = Key(objRequest.Callsign), .Param = objRequest.Param, .Value = objRequest.Value})
                objResponse = New RadioNetworkParamsAddResponse
            Case "/mps/add"
                Dim objRequest = Read(Of MessagePickupStationAdd)(objContext, strBody)
                lstMPS.RemoveAll(Function(m) m.Callsign = Key(objRequest.Callsign) AndAlso m.MpsCallsign = Key(objRequest.MpsCallsign))
                lstMPS.Add(New MessagePickupStationRecord With {.Timestamp = Date.UtcNow, .Callsign = Key(objRequest.Callsign), .MpsCallsign = Key(objRequest.MpsCallsign)})
                objResponse = New MessagePickupStationAddResponse
            Case "/mps/get"
                Dim strCallsign As String = Key(Read(Of MessagePickupStationGet)(strBody).Callsign)
                objResponse = New MessagePickupStationGetResponse With {.MpsList = lstMPS.Where(Function(m) m.Callsign = strCallsign).ToList}
            Case "/mps/list"
                objResponse = New MessagePickupStationListResponse With {.MpsList = lstMPS.ToList}
            Case "/mps/delete"
                Dim strCallsign As String = Key(Read(Of MessagePickupStationDelete)(objContext, strBody).Callsign)
                lstMPS.RemoveAll(Function(m) m.Callsign = strCallsign)
                objResponse = New MessagePickupStationDeleteResponse
            Case "/hybirdStation/list"
                objResponse = New HybridStationListResponse With {.HybirdList = ReadRecords("hybrid.txt").Select(Function(f) New HybirdRecord With {
                    .Callsign = f(0), .AutomaticForwarding = CBool(f(1)), .ManualForwarding = CBool(f(2))}).ToList}
            Case "/inquiries/catalog"
                objResponse = New InquiriesCatalogResponse With {.Inquiries = ReadRecords("catalog.txt").Select(Function(f) New InquiryRecord With {
                    .Category = f(0), .InquiryId = f(1), .Subject = f(2), .SizeEstimate = CInt(f(3)), .Timestamp = Date.Parse(f(4))}).ToList}
            Case "/session/add"
                lstSessions.Add(Read(Of SessionRecordAdd)(strBody))
                objResponse = New SessionRecordAddResponse
            Case "/json/reply/TrafficAdd"
                lstTraffic.Add(strBody)
                objResponse = New WebServiceResponse
            Case Else
                objContext.Response.StatusCode = 404
                Return
        End Select

        objContext.Response.ContentType = "application/json"
        Dim objSerializer As New DataContractJsonSerializer(objResponse.GetType)
        objSerializer.WriteObject(objContext.Response.OutputStream, objResponse)
    End Sub

    ' Listing (one name a line) of the update folder or its "test" subfolder, or one file of them
    Private Sub ServeUpdate(objContext As HttpListenerContext, strName As String)
        Dim strPath As String = Path.Combine(strUpdateFolder, strName)
        Dim bytReply() As Byte
        If Directory.Exists(strPath) Then
            bytReply = Encoding.UTF8.GetBytes(String.Join(vbCrLf, Directory.GetFiles(strPath).Select(Function(f) Path.GetFileName(f))))
        ElseIf File.Exists(strPath) Then
            bytReply = File.ReadAllBytes(strPath)
        Else
            objContext.Response.StatusCode = 404
            Return
        End If
        objContext.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
    End Sub

    ' The gateway channels listed in channels.txt of the update folder (Callsign|Grid square|Frequency Hz|Mode|Hours|Service code
    ' a line) that lie in the asked frequency range and have one of the asked modes and service codes
    Private Sub ReportChannels(objContext As HttpListenerContext)
        Dim objQuery As Specialized.NameValueCollection = objContext.Request.QueryString
        Dim strModes() As String = If(objQuery("Modes"), "").Split(","c)
        Dim strCodes() As String = If(objQuery("ServiceCodes"), "").Split(" "c, "+"c, ","c)
        Dim strFile As String = Path.Combine(strUpdateFolder, "channels.txt")
        Dim lstChannels As New List(Of String)
        For Each strLine As String In If(File.Exists(strFile), File.ReadAllLines(strFile), New String() {})
            Dim strFields() As String = strLine.Split("|"c)
            If strFields.Length < 6 OrElse CInt(strFields(2)) < CInt(objQuery("FrequencyMinimum")) OrElse CInt(strFields(2)) > CInt(objQuery("FrequencyMaximum")) Then Continue For
            If Not strModes.Contains(strFields(3)) OrElse Not strCodes.Contains(strFields(5)) Then Continue For
            lstChannels.Add(String.Format("{{""Callsign"":""{0}"",""Gridsquare"":""{1}"",""Frequency"":{2},""Mode"":{3},""Hours"":""{4}"",""ServiceCode"":""{5}""}}", strFields))
        Next
        Dim bytReply() As Byte = Encoding.UTF8.GetBytes("{""Channels"":[" & String.Join(",", lstChannels) & "]}")
        objContext.Response.ContentType = "application/json"
        objContext.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
    End Sub

    ' The fields of the lines of a file of the update folder (hybrid.txt: Callsign|Automatic forwarding|Manual forwarding, True or
    ' False; catalog.txt: Category|Inquiry id|Subject|Size estimate|Date), none if it is missing
    Private Function ReadRecords(strName As String) As IEnumerable(Of String())
        Dim strFile As String = Path.Combine(strUpdateFolder, strName)
        Return If(File.Exists(strFile), File.ReadAllLines(strFile), New String() {}).Where(Function(l) l.Trim <> "").Select(Function(l) l.Split("|"c))
    End Function

    ' A request from its JSON body, or from the query string of a GET (each property of the request by its name, in any case)
    Private Function Read(Of T As New)(objContext As HttpListenerContext, strBody As String) As T
        If strBody <> "" Then Return Read(Of T)(strBody)
        Dim objRequest As New T
        For Each objProperty In GetType(T).GetProperties.Where(Function(p) objContext.Request.QueryString(p.Name) IsNot Nothing)
            objProperty.SetValue(objRequest, objContext.Request.QueryString(objProperty.Name))
        Next
        Return objRequest
    End Function

    Private Function Read(Of T)(strJson As String) As T
        Using objStream As New MemoryStream(Encoding.UTF8.GetBytes(strJson))
            Return CType(New DataContractJsonSerializer(GetType(T)).ReadObject(objStream), T)
        End Using
    End Function

    Private Function Fail(strMessage As String) As WebServiceResponse
        Return New WebServiceResponse With {.ErrorCode = 1, .ErrorMessage = strMessage}
    End Function

    Private Function Key(strCallsign As String) As String
        Return If(strCallsign, "").Trim.ToUpper
    End Function

End Module

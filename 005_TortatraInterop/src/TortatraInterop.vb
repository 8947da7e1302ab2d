Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports Dto = tortatra.cms.dto

''' <summary>
''' The program's link to the message server: its web services (JSON over HTTP at the routes of
''' tortatra.cms.dto, below WebServicesURL), its telnet port (ConnectToServer) and the rules that
''' need no server (Partial files CallsignRules.vb, Coordinates.vb, TextRules.vb).
''' </summary>
Public Class TortatraInterop

    ' Seconds a HaveInternetConnection answer is reused before the server is asked again
    Private Const intInternetCheckSeconds As Integer = 60

    Private dttLastInternetCheck As Date = Date.MinValue
    Private blnLastInternetResult As Boolean
    Private intWebTimeout As Integer = 30000

    ''' <summary>
    ''' Base URL of the web services, e.g. http://127.0.0.1:8085/ (a program setting).
    ''' </summary>
    Public Property WebServicesURL As String

    ''' <summary>
    ''' Host of the message server's telnet ports, used when ConnectToServer is given no host.
    ''' </summary>
    Public Property CMSHost As String

    ''' <summary>
    ''' Text of the last failure of a server call ("" until one fails).
    ''' </summary>
    Public Property LastError As String = ""

    Public Sub New(strWebServicesURL As String, strCMSHost As String)
        WebServicesURL = strWebServicesURL
        CMSHost = strCMSHost
    End Sub

#Region "Internet"

    ''' <summary>
    ''' True if the web services answer. An answer is reused for a minute unless blnForce is set.
    ''' </summary>
    Public Function HaveInternetConnection(strCaller As String, blnForce As Boolean) As Boolean
        If blnForce Or Date.UtcNow.Subtract(dttLastInternetCheck).TotalSeconds > intInternetCheckSeconds Then
            TestInternet(strCaller, True)
        End If
        Return blnLastInternetResult
    End Function

    ''' <summary>
    ''' Asks the web services at once. With blnRemember the answer also serves HaveInternetConnection.
    ''' </summary>
    Public Function TestInternet(strCaller As String, Optional blnRemember As Boolean = True) As Boolean
        Dim blnResult As Boolean = CallService(Of Dto.Ping, Dto.PingResponse)("/ping", New Dto.Ping) IsNot Nothing
        If blnRemember Then
            blnLastInternetResult = blnResult
            dttLastInternetCheck = Date.UtcNow
        End If
        Return blnResult
    End Function

    Public Sub ClearInternetCheckTime()
        dttLastInternetCheck = Date.MinValue
    End Sub

    ''' <summary>
    ''' Satellite links are slow: web calls then wait up to two minutes.
    ''' </summary>
    Public Sub SetSatPhoneMode(blnSatPhone As Boolean)
        intWebTimeout = If(blnSatPhone, 120000, 30000)
    End Sub

#End Region

#Region "Accounts"

    Public Function AccountExists(strCallsign As String, strRequester As String) As Enumerations.AccountValidationCodes
        Dim objResponse = CallService(Of Dto.AccountExists, Dto.AccountExistsResponse)("/account/exists", New Dto.AccountExists With {.Callsign = strCallsign})
        If objResponse Is Nothing Then Return Enumerations.AccountValidationCodes.SERVER_ERROR
        If objResponse.CallsignExists Then Return Enumerations.AccountValidationCodes.ACCOUNT_VALID
        Return Enumerations.AccountValidationCodes.ACCOUNT_NOT_FOUND
    End Function

    Public Function AccountRegistered(strCallsign As String) As Boolean
        Return AccountExists(strCallsign, strCallsign) = Enumerations.AccountValidationCodes.ACCOUNT_VALID
    End Function

    ''' <summary>
    ''' Registers a callsign with its password, or a tactical address. Returns "" or the error.
    ''' </summary>
    Public Function AccountAdd(strCallsign As String, strPassword As String) As String
        Dim objResponse As Dto.WebServiceResponse
        If IsTacticalAddress(strCallsign) Then
            objResponse = CallService(Of Dto.AccountTacticalAdd, Dto.WebServiceResponse)("/account/tactical/add", New Dto.AccountTacticalAdd With {.TacticalAccount = strCallsign})
            If objResponse IsNot Nothing AndAlso strPassword <> "" Then Return SetPassword(strCallsign, "", strPassword)
        Else
            objResponse = CallService(Of Dto.AccountAdd, Dto.AccountAddResponse)("/account/add", New Dto.AccountAdd With {.Callsign = strCallsign, .Password = strPassword})
        End If
        Return If(objResponse Is Nothing, LastError, "")
    End Function

    Public Function TacticalAddressExists(strTacticalAddress As String, strRequester As String) As Boolean
        Dim objResponse = CallService(Of Dto.AccountTacticalExists, Dto.AccountTacticalExistsResponse)("/account/tactical/exists", New Dto.AccountTacticalExists With {.TacticalAccount = strTacticalAddress})
        Return objResponse IsNot Nothing AndAlso objResponse.Tactical
    End Function

    Public Function AccountHasPassword(strCallsign As String) As Boolean
        Dim objResponse = CallService(Of Dto.AccountSettingsGet, Dto.AccountSettingsGetResponse)("/account/settings/get", New Dto.AccountSettingsGet With {.Callsign = strCallsign})
        Return objResponse IsNot Nothing AndAlso Not String.IsNullOrEmpty(objResponse.Password)
    End Function

    ''' <summary>
    ''' Returns a message if the account is locked out, else "".
    ''' </summary>
    Public Function CheckAccountLockedOut(strCallsign As String) As String
        Dim objResponse = CallService(Of Dto.AccountLockedOutGet, Dto.AccountLockedOutGetResponse)("/account/lockedOut/get", New Dto.AccountLockedOutGet With {.Callsign = strCallsign})
        If objResponse IsNot Nothing AndAlso objResponse.LockedOut Then Return "The account " & strCallsign & " is locked out."
        Return ""
    End Function

    Public Function ValidatePassword(strCallsign As String, strPassword As String, strRequester As String) As Boolean
        Dim objResponse = CallService(Of Dto.AccountPasswordValidate, Dto.AccountPasswordValidateResponse)("/account/password/validate", New Dto.AccountPasswordValidate With {.Callsign = strCallsign, .Password = strPassword})
        Return objResponse IsNot Nothing AndAlso objResponse.IsValid
    End Function

    ''' <summary>
    ''' Changes the password; the server must accept the old one. Returns "" or the error.
    ''' </summary>
    Public Function SetPassword(strCallsign As String, strOldPassword As String, strNewPassword As String) As String
        Dim objResponse = CallService(Of Dto.AccountPasswordChange, Dto.AccountPasswordChangeResponse)("/account/password/change", New Dto.AccountPasswordChange With {.Callsign = strCallsign, .OldPassword = strOldPassword, .NewPassword = strNewPassword})
        Return If(objResponse Is Nothing, LastError, "")
    End Function

    Public Function AccountPasswordRecoveryEmailSet(strCallsign As String, strPassword As String, strRecoveryEmail As String, blnReplace As Boolean) As String
        Dim objResponse = CallService(Of Dto.AccountPasswordRecoveryEmailSet, Dto.AccountPasswordRecoveryEmailSetResponse)("/account/password/recovery/email/set", New Dto.AccountPasswordRecoveryEmailSet With {.Callsign = strCallsign, .RecoveryEmail = strRecoveryEmail})
        Return If(objResponse Is Nothing, LastError, "")
    End Function

    Public Function SetSysopInfo(strCallsign As String, strPassword As String, strCity As String, strAdditionalData As String, strCountry As String, strEmail As String,
                                 strGridSquare As String, strPhone As String, strPostalCode As String, strState As String, strStreetAddress1 As String,
                                 strStreetAddress2 As String, strName As String, strWebSite As String) As String
        Dim objRequest As New Dto.SysopAdd With {.Callsign = strCallsign, .City = strCity, .Comments = strAdditionalData, .Country = strCountry, .Email = strEmail,
            .GridSquare = strGridSquare, .Phones = strPhone, .PostalCode = strPostalCode, .State = strState, .StreetAddress1 = strStreetAddress1,
            .StreetAddress2 = strStreetAddress2, .SysopName = strName, .Website = strWebSite}
        Return If(CallService(Of Dto.SysopAdd, Dto.SysopAddResponse)("/sysop/add", objRequest) Is Nothing, LastError, "")
    End Function

    ''' <summary>
    ''' Returns the parameter's value, "" if it is not set, or "--- " and the error.
    ''' </summary>
    Public Function GetNetworkParameter(strCallsign As String, strPassword As String, strParam As String) As String
        Dim objResponse = CallService(Of Dto.RadioNetworkParamsGet, Dto.RadioNetworkParamsGetResponse)("/radioNetwork/params/get", New Dto.RadioNetworkParamsGet With {.Callsign = strCallsign, .Param = strParam})
        If objResponse Is Nothing Then Return "--- " & LastError
        If objResponse.ParamList.Count = 0 Then Return ""
        Return objResponse.ParamList(0).Value
    End Function

    Public Function SetNetworkParameter(strCallsign As String, strPassword As String, strParam As String, strValue As String) As Boolean
        Return CallService(Of Dto.RadioNetworkParamsAdd, Dto.RadioNetworkParamsAddResponse)("/radioNetwork/params/add", New Dto.RadioNetworkParamsAdd With {.Callsign = strCallsign, .Param = strParam, .Value = strValue}) IsNot Nothing
    End Function

    ''' <summary>
    ''' The pickup stations registered for a callsign, or Nothing if the server can't be asked.
    ''' </summary>
    Public Function GetAllMPSForCallsign(strCallsign As String, strRequester As String) As List(Of TortatraServiceClasses.MessagePickupStationRecord)
        Dim objResponse = CallService(Of Dto.MessagePickupStationGet, Dto.MessagePickupStationGetResponse)("/mps/get", New Dto.MessagePickupStationGet With {.Callsign = strCallsign, .Requester = strRequester})
        If objResponse Is Nothing Then Return Nothing
        Return objResponse.MpsList.Select(Function(objRecord) New TortatraServiceClasses.MessagePickupStationRecord With {
            .Timestamp = objRecord.Timestamp, .Callsign = objRecord.Callsign, .MpsCallsign = objRecord.MpsCallsign}).ToList
    End Function

#End Region

#Region "Records"

    ''' <summary>
    ''' Posts the usage record as the named network parameter of the callsign.
    ''' </summary>
    Public Function PostUsageRecord(strCallsign As String, strPassword As String, strRecordName As String, strRecord As String) As Boolean
        Return SetNetworkParameter(strCallsign, strPassword, strRecordName, strRecord)
    End Function

    Public Function SessionRecordAdd(dtmTimestamp As Date, strApplication As String, strVersion As String, strCMS As String, strServer As String, strServerGridSquare As String,
                                     strClient As String, strClientGridSquare As String, strSID As String, strMode As String, intFrequency As Integer, intKilometers As Integer,
                                     intDegrees As Integer, strLastCommand As String, intMessagesSent As Integer, intMessagesReceived As Integer, intBytesSent As Integer,
                                     intBytesReceived As Integer, intHoldingSeconds As Integer, strIdTag As String) As String
        Dim objRequest As New Dto.SessionRecordAdd With {.Timestamp = dtmTimestamp, .Application = strApplication, .Version = strVersion, .Cms = strCMS, .Server = strServer,
            .Client = strClient, .Sid = strSID, .Mode = strMode, .Frequency = intFrequency, .Kilometers = intKilometers, .Degrees = intDegrees, .LastCommand = strLastCommand,
            .MessagesSent = intMessagesSent, .MessagesReceived = intMessagesReceived, .BytesSent = intBytesSent, .BytesReceived = intBytesReceived,
            .HoldingSeconds = intHoldingSeconds, .IdTag = strIdTag}
        Return If(CallService(Of Dto.SessionRecordAdd, Dto.SessionRecordAddResponse)("/session/add", objRequest) Is Nothing, LastError, "")
    End Function

    ''' <summary>
    ''' Logs a peer-to-peer or relayed message. The contract declares no route for it, so it goes to
    ''' the service's default route for the request class. Returns "" or the error.
    ''' </summary>
    Public Function TrafficAdd(objTraffic As TortatraServiceClasses.TrafficAdd) As String
        Return If(CallService(Of TortatraServiceClasses.TrafficAdd, Dto.WebServiceResponse)("/json/reply/TrafficAdd", objTraffic) Is Nothing, LastError, "")
    End Function

#End Region

#Region "Autoupdate"

    Public Function GetAutoupdateURL(blnTestMode As Boolean) As String
        Return WebServicesURL.TrimEnd("/"c) & If(blnTestMode, "/autoupdate/test/", "/autoupdate/")
    End Function

    ''' <summary>
    ''' The names of the files on the update server (one a line in its listing), or Nothing.
    ''' </summary>
    Public Function GetAutoupdateFileList(blnTestMode As Boolean) As List(Of String)
        Try
            Using objClient As New WebClientExtended With {.Timeout = intWebTimeout}
                Dim strListing As String = objClient.DownloadString(GetAutoupdateURL(blnTestMode))
                Return strListing.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList
            End Using
        Catch ex As Exception
            LastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Downloads an update file into the folder strLocalPath as strLocalFile. Returns "" or the error.
    ''' </summary>
    Public Function DownloadUpdateFile(blnTestMode As Boolean, strRemoteFile As String, strLocalPath As String, strLocalFile As String) As String
        Try
            Using objClient As New WebClientExtended With {.Timeout = intWebTimeout}
                objClient.DownloadFile(GetAutoupdateURL(blnTestMode) & Uri.EscapeDataString(strRemoteFile), Path.Combine(strLocalPath, strLocalFile))
            End Using
            Return ""
        Catch ex As Exception
            LastError = ex.Message
            Return ex.Message
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Opens the message server's telnet port: over SSL a TcpClient with its SslStream, else an
    ''' Ipport. Returns Nothing (and sets LastError) if no connection is made in intTimeout seconds.
    ''' </summary>
    Public Function ConnectToServer(strHost As String, intPort As Integer, blnSSL As Boolean, intTimeout As Integer) As Enumerations.CMSconnection
        If strHost = "" Then strHost = CMSHost
        Dim objConnection As New Enumerations.CMSconnection With {.strCMSName = strHost, .strCMSCity = strHost, .blnSSL = blnSSL}
        Try
            Dim objAddress As IPAddress = Dns.GetHostAddresses(strHost)(0)
            objConnection.strCMSIP = objAddress.ToString
            If blnSSL Then
                objConnection.objTcpClient = New TcpClient(objAddress.AddressFamily)
                If Not objConnection.objTcpClient.ConnectAsync(objAddress, intPort).Wait(intTimeout * 1000) Then
                    Throw New TimeoutException("No answer from " & strHost & ":" & intPort.ToString)
                End If
                objConnection.objSSL = New SslStream(objConnection.objTcpClient.GetStream())
                objConnection.objSSL.AuthenticateAsClient(strHost)
            Else
                Dim objPort As New nsoftware.IPWorks.Ipport
                objConnection.objIPPort = objPort
                objPort.Timeout = intTimeout
                ' The caller turns data input on once its handlers are attached.
                objPort.AcceptData = False
                objPort.Connect(objConnection.strCMSIP, intPort)
            End If
            Return objConnection
        Catch ex As Exception
            LastError = If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)
            objConnection.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts the request as JSON to the route and reads the JSON answer. Returns Nothing, with the
    ''' reason in LastError, when the server can't be reached or answers with an error code.
    ''' </summary>
    Private Function CallService(Of TRequest As Class, TResponse As Dto.WebServiceResponse)(strRoute As String, objRequest As TRequest) As TResponse
        Try
            Using objClient As New WebClientExtended With {.Timeout = intWebTimeout}
                objClient.Encoding = Text.Encoding.UTF8
                objClient.Headers(HttpRequestHeader.ContentType) = "application/json"
                Dim strReply As String = objClient.UploadString(WebServicesURL.TrimEnd("/"c) & strRoute & "?format=json", JsonSerializer(Of TRequest).Serialize(objRequest))
                Dim objResponse As TResponse = JsonSerializer(Of TResponse).DeSerialize(strReply)
                If objResponse.ErrorCode <> 0 Then
                    LastError = objResponse.ErrorMessage
                    Return Nothing
                End If
                Return objResponse
            End Using
        Catch ex As Exception
            LastError = ex.Message
            Return Nothing
        End Try
    End Function

End Class

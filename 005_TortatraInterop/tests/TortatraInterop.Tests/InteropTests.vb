Imports System.Net
Imports System.Net.Sockets
Imports TortatraInterop

Public Class InteropTests

    Private Shared Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        Return intPort
    End Function

    Private Shared Function NewInterop(intPort As Integer) As Global.TortatraInterop.TortatraInterop
        Return New Global.TortatraInterop.TortatraInterop("http://127.0.0.1:" & intPort.ToString & "/", "127.0.0.1")
    End Function

    <Fact>
    Public Sub CallsignsAndTacticalAddresses()
        Dim objInterop = NewInterop(1)
        Assert.True(objInterop.IsValidCallsign("w1aw-10"))
        Assert.False(objInterop.IsValidCallsign("W1AW-16"))
        Assert.True(objInterop.IsUSHAMCallSign("K1ABC-5"))
        Assert.True(objInterop.IsCanadianCallSign("VE3XYZ"))
        Assert.False(objInterop.NorthAmericanCallsign("G4ABC"))
        Assert.True(objInterop.IsTacticalAddress("EOC-CITY"))
        Assert.Equal("", objInterop.ValidateTacticalAddress("EOC-CITY", False, 24))
        Assert.NotEqual("", objInterop.ValidateTacticalAddress("SYSTEM-X", False, 24))
        Assert.NotEqual("", objInterop.ValidateTacticalAddress("EOC-CITY", False, 5))
    End Sub

    <Fact>
    Public Sub AccountAgainstTheWebServices()
        Dim intPort As Integer = FreePort()
        Dim objListener = WebServices.WebServices.Start(intPort, "")
        Try
            Dim objInterop = NewInterop(intPort)
            Assert.True(objInterop.HaveInternetConnection("test", True))
            Assert.Equal(Enumerations.AccountValidationCodes.ACCOUNT_NOT_FOUND, objInterop.AccountExists("N0CALL", "N0CALL"))
            Assert.Equal("", objInterop.AccountAdd("N0CALL", "secret1"))
            Assert.Equal(Enumerations.AccountValidationCodes.ACCOUNT_VALID, objInterop.AccountExists("N0CALL", "N0CALL"))
            Assert.True(objInterop.ValidatePassword("N0CALL", "secret1", ""))
            Assert.Equal("", objInterop.SetPassword("N0CALL", "secret1", "secret2"))
            Assert.True(objInterop.ValidatePassword("N0CALL", "secret2", ""))

            ' Bad password: refused, and a change with the wrong old password reports an error
            Assert.False(objInterop.ValidatePassword("N0CALL", "secret1", ""))
            Assert.NotEqual("", objInterop.SetPassword("N0CALL", "wrong", "secret3"))
            Assert.True(objInterop.ValidatePassword("N0CALL", "secret2", ""))
        Finally
            objListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ServerDown()
        Dim objInterop = NewInterop(FreePort())
        Assert.False(objInterop.HaveInternetConnection("test", True))
        Assert.Equal(Enumerations.AccountValidationCodes.SERVER_ERROR, objInterop.AccountExists("N0CALL", "N0CALL"))
        Assert.StartsWith("---", objInterop.GetNetworkParameter("N0CALL", "", "PendingMessageNotification"))
        Assert.Null(objInterop.GetAllMPSForCallsign("N0CALL", "N0CALL"))
        Assert.NotEqual("", objInterop.LastError)
    End Sub

    <Fact>
    Public Sub ConnectToServer()
        Dim objServer As New TcpListener(IPAddress.Loopback, 0)
        objServer.Start()
        Dim intPort As Integer = CType(objServer.LocalEndpoint, IPEndPoint).Port
        Dim objInterop = NewInterop(1)
        Dim objConnection = objInterop.ConnectToServer("", intPort, False, 5)
        Assert.NotNull(objConnection)
        Assert.Equal("127.0.0.1", objConnection.strCMSIP)
        Assert.True(objConnection.objIPPort.Connected)
        objConnection.Close()
        objServer.Stop()
        Assert.Null(objInterop.ConnectToServer("", intPort, True, 5))
    End Sub

    <Fact>
    Public Sub ChannelReportDecode()
        Dim objInterop = NewInterop(1)
        Dim lstChannels = objInterop.DecodeChannelReport("{""Channels"":[{""Callsign"":""W1AW"",""Gridsquare"":""FN31pr"",""Frequency"":145010000,""Mode"":3,""Hours"":""00-23"",""ServiceCode"":""PUBLIC""}]}")
        Assert.Single(lstChannels)
        Assert.Equal("W1AW", lstChannels(0).Callsign)
        Assert.Equal(9600, objInterop.ModeToBaud(lstChannels(0).Mode))
        Assert.Empty(objInterop.DecodeChannelReport("not a report"))
    End Sub

    <Fact>
    Public Sub MGRS()
        Dim objInterop = NewInterop(1)
        ' Expected values from an independent Krueger-series UTM computation
        Assert.Equal("18S UJ 23479 06483", objInterop.LatitudeLongitudeToMGRS(38.8895, -77.03528))
        Assert.Equal("56H LH 34900 52288", objInterop.LatitudeLongitudeToMGRS(-33.8568, 151.2153))
        Dim objPosition = objInterop.MGRStoLatitudeLongitude("56H LH 34900 52288")
        Assert.True(objPosition.blnValid)
        Assert.Equal(-33.8568, objPosition.dblLatitude, 4)
        Assert.Equal(151.2153, objPosition.dblLongitude, 4)
        Assert.False(objInterop.MGRStoLatitudeLongitude("18SUJ234870648").blnValid)
    End Sub

    <Fact>
    Public Sub HeaderDecode()
        Dim objInterop = NewInterop(1)
        Assert.Equal("Re: café", objInterop.DecodeHeader("Re: =?iso-8859-1?Q?caf=E9?="))
        Assert.Equal("Grüße", objInterop.DecodeHeader(objInterop.EncodeHeader("Grüße")))
    End Sub

End Class

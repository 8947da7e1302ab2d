Imports System.Net
Imports System.Net.Sockets
Imports IxteDex
Imports Xunit

Public Class PortTests

    <Fact>
    Public Sub SetupChoiceIsSavedAndTheTerminalTalksOverTcp()
        Dim strINI As String = IO.Path.GetTempFileName()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        Dim intPort As Integer
        objListener.Start()
        intPort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        ' The TNC side answers with what it receives.
        Dim objEcho As New Threading.Thread(Sub()
                                                Using objClient As TcpClient = objListener.AcceptTcpClient()
                                                    Dim bytBuffer(99) As Byte
                                                    Dim intCount As Integer = objClient.GetStream.Read(bytBuffer, 0, 100)
                                                    objClient.GetStream.Write(bytBuffer, 0, intCount)
                                                    Threading.Thread.Sleep(500)
                                                End Using
                                            End Sub)
        objEcho.Start()

        objINIFile = New INIFile(strINI)
        blnUseTCP = False
        intBaudRate = 9600
        intDataBits = 8
        Dim dlgSetup As New Setup
        dlgSetup.Show()
        CType(dlgSetup.Controls.Find("rdoUseTCP", True)(0), RadioButton).Checked = True
        dlgSetup.Controls.Find("txtURL", True)(0).Text = "127.0.0.1:" & intPort
        dlgSetup.Controls.Find("txtWriteTimeout", True)(0).Text = "2500"
        ' The designer names the Update button "btnUpdat".
        CType(dlgSetup.Controls.Find("btnUpdat", True)(0), Button).PerformClick()

        Dim objSaved As New INIFile(strINI)
        Assert.True(objSaved.GetBoolean("Properties", "Use TCP", False))
        Assert.Equal("127.0.0.1", objSaved.GetString("Properties", "IP Address", ""))
        Assert.Equal(intPort, objSaved.GetInteger("Properties", "IP Port", 0))
        Assert.Equal(2500, objSaved.GetInteger("Properties", "Write Timeout", 0))

        Dim objPort As New Port
        objPort.InitializePort()
        Assert.True(objPort.Connect())
        objPort.Write("hello" & vbCr)
        Dim bytReceived() As Byte = Nothing
        For intI As Integer = 1 To 50
            bytReceived = objPort.Read()
            If bytReceived IsNot Nothing Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("hello" & vbCr, Text.Encoding.ASCII.GetString(bytReceived))
        objPort.Close()
        Assert.False(objPort.IsOpen())
        objListener.Stop()
    End Sub

    <Fact>
    Public Sub RefusedConnectionLeavesThePortClosed()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        intIPPort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        blnUseTCP = True
        strIPAddress = "127.0.0.1"

        Dim objPort As New Port
        objPort.InitializePort()
        Assert.False(objPort.Connect())
        Assert.False(objPort.IsOpen())
    End Sub

End Class

''' <summary>
''' What the test classes share: waits for a session form's state while the window messages are
''' pumped, free ports of this machine, and the stand-ins of stubs/.
''' </summary>
Public Module SessionWaits
    Public ReadOnly strStubs As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Main).Assembly.Location), "..", "..", "..", "..", "..", "stubs"))

    Public Function WaitFor(fncCondition As Func(Of Boolean), intSeconds As Integer) As Boolean
        Dim dttLimit As Date = Now.AddSeconds(intSeconds)
        Do Until fncCondition()
            If Now > dttLimit Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private ReadOnly objRandom As New Random()

    ' A free port with the one above it free too, in the range the TNC settings allow (2000 to
    ' 32000), apart from the pair given.
    Public Function FreePort(Optional intTaken As Integer = 0) As Integer
        Do
            Dim intPort As Integer = objRandom.Next(20000, 31999)
            If Math.Abs(intPort - intTaken) < 2 Then Continue Do
            Dim objFirst As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, intPort)
            Dim objSecond As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, intPort + 1)
            Try
                objFirst.Start()
                objSecond.Start()
                Return intPort
            Catch ex As System.Net.Sockets.SocketException
            Finally
                objFirst.Stop()
                objSecond.Stop()
            End Try
        Loop
    End Function

    Public Function PortAnswers(intPort As Integer) As Boolean
        Try
            Using objClient As New System.Net.Sockets.TcpClient("127.0.0.1", intPort)
            End Using
            Return True
        Catch ex As System.Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ' Starts stubs/<strName> under Mono with the arguments, kept in lstProcesses if one is given, its
    ' output in sbdOutput if one is given and strServer as its message server if one is given, and
    ' waits until intPort answers, unless it is 0.
    Public Function StartStandIn(strName As String, strArguments As String, intPort As Integer, lstProcesses As List(Of Diagnostics.Process), Optional sbdOutput As Text.StringBuilder = Nothing, Optional strServer As String = Nothing) As Diagnostics.Process
        Dim objInfo As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(strStubs, strName, "bin", "Debug", strName & ".exe") & """ " & strArguments) With {.UseShellExecute = False, .RedirectStandardOutput = sbdOutput IsNot Nothing}
        If strServer IsNot Nothing Then objInfo.EnvironmentVariables("TNCHOSTS_SERVER") = strServer
        Dim objProcess As Diagnostics.Process = Diagnostics.Process.Start(objInfo)
        If sbdOutput IsNot Nothing Then
            AddHandler objProcess.OutputDataReceived, Sub(s, e)
                                                          SyncLock sbdOutput
                                                              sbdOutput.AppendLine(e.Data)
                                                          End SyncLock
                                                      End Sub
            objProcess.BeginOutputReadLine()
        End If
        If lstProcesses IsNot Nothing Then lstProcesses.Add(objProcess)
        If intPort <> 0 Then Assert.True(WaitFor(Function() PortAnswers(intPort), 30), strName & " did not start")
        Return objProcess
    End Function
End Module

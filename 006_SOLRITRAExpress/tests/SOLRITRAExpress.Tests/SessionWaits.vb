''' <summary>
''' What the test classes share: waits for a session form's state while the window messages are
''' pumped, and free ports of this machine.
''' </summary>
Public Module SessionWaits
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
End Module

''' <summary>
''' Probes a server over TCP. The constructor starts the connection; once the component is ready to
''' send, it sends "#" and a carriage return, and Success turns True when received text begins with
''' "#". Callers poll Success and then must call Close to disconnect and release the component. A
''' failed connect leaves Success False, whether it throws or reports a nonzero status code.
''' </summary>
Public Class SELSALORServerTest

    Private WithEvents objIPPort As nsoftware.IPWorks.Ipport

    Private blnSuccess As Boolean = False

    Public Sub Close()

        If Not objIPPort Is Nothing Then
            objIPPort.Disconnect()
            objIPPort.Dispose()
            ' Clearing the field makes a second Close call do nothing.
            objIPPort = Nothing
        End If

    End Sub

    Private Sub Connected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs) Handles objIPPort.OnConnected

        If e.StatusCode <> 0 Then
            blnSuccess = False
            objIPPort.Disconnect()
        End If

    End Sub

    Private Sub DataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPort.OnDataIn

        If e.Text.StartsWith("#") Then
            blnSuccess = True
        End If

    End Sub

    Public Sub New(ByVal strHost As String, ByVal intPort As Integer)

        Try
            objIPPort = New nsoftware.IPWorks.Ipport
            objIPPort.Config("AbsoluteTimeout=True")
            objIPPort.Timeout = 12
            objIPPort.Connect(strHost, intPort)


        Catch ex As Exception
            blnSuccess = False

        End Try

    End Sub

    Private Sub ReadyToSend(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportReadyToSendEventArgs) Handles objIPPort.OnReadyToSend

        objIPPort.DataToSend = "#" + vbCr

    End Sub

    Public ReadOnly Property Success() As Boolean
        Get
            Return blnSuccess
        End Get
    End Property

End Class

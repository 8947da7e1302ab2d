' Stand-in for the nsoftware.IPWorks Ipport component (not served by any registry): a TCP client over
' System.Net.Sockets with the members the session forms call. Connect blocks up to Timeout seconds;
' OnDataIn, OnDisconnected and OnError are raised from a background reader thread (the forms marshal
' to the UI themselves). With EOL set, OnDataIn carries one line at a time without the EOL.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace nsoftware.IPWorks

    Public Class Ipport
        Inherits Component

        Private Shared ReadOnly objLatin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

        Private objClient As TcpClient
        Private objStream As NetworkStream
        Private blnConnected As Boolean
        Private strLineBuffer As String = ""

        Public Event OnConnected(sender As Object, e As IpportConnectedEventArgs)
        Public Event OnDataIn(sender As Object, e As IpportDataInEventArgs)
        Public Event OnDisconnected(sender As Object, e As IpportDisconnectedEventArgs)
        Public Event OnError(sender As Object, e As IpportErrorEventArgs)
        Public Event OnReadyToSend(sender As Object, e As IpportReadyToSendEventArgs)

        Public Property About As String = ""
        Public Property AcceptData As Boolean = True
        Public Property Linger As Boolean = True
        Public Property KeepAlive As Boolean
        ' Seconds allowed for Connect.
        Public Property Timeout As Integer = 60
        Public Property LocalHost As String = ""
        Public Property EOL As String = ""
        Public Property RemoteHost As String = ""
        Public Property RemotePort As Integer
        ' Bytes written by the last DataToSend/DataToSendB/Send/SetDataToSend.
        Public ReadOnly Property BytesSent As Integer

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ' Setting True connects to RemoteHost:RemotePort; setting False disconnects.
        Public Property Connected As Boolean
            Get
                Return blnConnected
            End Get
            Set(value As Boolean)
                If value Then
                    If Not blnConnected Then Connect(RemoteHost, RemotePort)
                ElseIf objClient IsNot Nothing Then
                    Disconnect()
                End If
            End Set
        End Property

        Public Function Config(strSetting As String) As String
            Return ""
        End Function

        Public Sub Connect(strHost As String, intPort As Integer)
            RemoteHost = strHost
            RemotePort = intPort
            Dim objNew As New TcpClient()
            Try
                If LocalHost <> "" Then objNew.Client.Bind(New IPEndPoint(IPAddress.Parse(LocalHost), 0))
                If KeepAlive Then objNew.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                Dim objResult As IAsyncResult = objNew.BeginConnect(strHost, intPort, Nothing, Nothing)
                If Not objResult.AsyncWaitHandle.WaitOne(If(Timeout > 0, Timeout * 1000, -1)) Then
                    objNew.Close()
                    Throw New SocketException(SocketError.TimedOut)
                End If
                objNew.EndConnect(objResult)
            Catch ex As SocketException
                objNew.Close()
                RaiseEvent OnConnected(Me, New IpportConnectedEventArgs(ex.ErrorCode, ex.Message))
                Throw New Exception(ex.ErrorCode.ToString & ": " & ex.Message, ex)
            End Try

            objClient = objNew
            objStream = objNew.GetStream()
            strLineBuffer = ""
            blnConnected = True
            Dim objReader As New Thread(AddressOf ReadLoop)
            objReader.IsBackground = True
            objReader.Start(objNew)
            RaiseEvent OnConnected(Me, New IpportConnectedEventArgs(0, "OK"))
            RaiseEvent OnReadyToSend(Me, New IpportReadyToSendEventArgs())
        End Sub

        Public Sub Disconnect()
            Dim objOld As TcpClient = objClient
            If objOld Is Nothing Then Exit Sub
            objClient = Nothing
            Try
                If Not Linger Then objOld.LingerState = New LingerOption(True, 0)
                objOld.Close()
            Catch
            End Try
            ReportDisconnected(0, "Disconnected")
        End Sub

        ' Events already come from the reader thread; nothing is held back for this call.
        Public Sub DoEvents()
        End Sub

        Public WriteOnly Property DataToSend As String
            Set(value As String)
                Send(objLatin1.GetBytes(value))
            End Set
        End Property

        Public WriteOnly Property DataToSendB As Byte()
            Set(value As Byte())
                Send(value)
            End Set
        End Property

        Public Sub SetDataToSend(bytData() As Byte, intOffset As Integer, intLength As Integer)
            If objStream Is Nothing OrElse Not blnConnected Then Throw New Exception("Not connected")
            _BytesSent = 0
            objStream.Write(bytData, intOffset, intLength)
            _BytesSent = intLength
        End Sub

        Public Sub Send(bytData() As Byte)
            SetDataToSend(bytData, 0, bytData.Length)
        End Sub

        Public Sub SendLine(strText As String)
            DataToSend = strText & vbCrLf
        End Sub

        Private Sub ReadLoop(objState As Object)
            Dim objMine As TcpClient = CType(objState, TcpClient)
            Dim bytBuffer(8191) As Byte
            Dim intCount As Integer
            Try
                Dim objMyStream As NetworkStream = objMine.GetStream()
                Do
                    ' AcceptData = False holds incoming data in the socket until it is set again.
                    While Not AcceptData And objClient Is objMine
                        Thread.Sleep(20)
                    End While
                    intCount = objMyStream.Read(bytBuffer, 0, bytBuffer.Length)
                    If intCount <= 0 Then Exit Do
                    Dim bytData(intCount - 1) As Byte
                    Array.Copy(bytBuffer, bytData, intCount)
                    DeliverData(bytData)
                Loop
                If objClient Is objMine Then
                    objClient = Nothing
                    objMine.Close()
                    ReportDisconnected(0, "Connection closed by remote host")
                End If
            Catch ex As Exception
                If objClient Is objMine Then
                    objClient = Nothing
                    objMine.Close()
                    Dim intCode As Integer = 0
                    If TypeOf ex.InnerException Is SocketException Then intCode = CType(ex.InnerException, SocketException).ErrorCode
                    RaiseEvent OnError(Me, New IpportErrorEventArgs(intCode, ex.Message))
                    ReportDisconnected(intCode, ex.Message)
                End If
            End Try
        End Sub

        Private Sub DeliverData(bytData() As Byte)
            If EOL = "" Then
                RaiseEvent OnDataIn(Me, New IpportDataInEventArgs(bytData))
                Exit Sub
            End If
            strLineBuffer &= objLatin1.GetString(bytData)
            Dim intPos As Integer = strLineBuffer.IndexOf(EOL)
            While intPos >= 0
                Dim strLine As String = strLineBuffer.Substring(0, intPos)
                strLineBuffer = strLineBuffer.Substring(intPos + EOL.Length)
                RaiseEvent OnDataIn(Me, New IpportDataInEventArgs(objLatin1.GetBytes(strLine)))
                intPos = strLineBuffer.IndexOf(EOL)
            End While
        End Sub

        Private Sub ReportDisconnected(intCode As Integer, strDescription As String)
            SyncLock Me
                If Not blnConnected Then Exit Sub
                blnConnected = False
            End SyncLock
            objStream = Nothing
            RaiseEvent OnDisconnected(Me, New IpportDisconnectedEventArgs(intCode, strDescription))
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Closes without raising events: the owner may already be gone.
            If disposing AndAlso objClient IsNot Nothing Then
                blnConnected = False
                objClient.Close()
                objClient = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

    Public Class IpportConnectedEventArgs
        Inherits EventArgs
        Public ReadOnly Property StatusCode As Integer
        Public ReadOnly Property Description As String
        Public Sub New(intStatusCode As Integer, strDescription As String)
            StatusCode = intStatusCode
            Description = strDescription
        End Sub
    End Class

    Public Class IpportDataInEventArgs
        Inherits EventArgs
        Public ReadOnly Property TextB As Byte()
        Public Sub New(bytText() As Byte)
            TextB = bytText
        End Sub
        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.GetEncoding(28591).GetString(TextB)
            End Get
        End Property
    End Class

    Public Class IpportDisconnectedEventArgs
        Inherits EventArgs
        Public ReadOnly Property StatusCode As Integer
        Public ReadOnly Property Description As String
        Public Sub New(intStatusCode As Integer, strDescription As String)
            StatusCode = intStatusCode
            Description = strDescription
        End Sub
    End Class

    Public Class IpportErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Property ErrorCode As Integer
        Public ReadOnly Property Description As String
        Public Sub New(intErrorCode As Integer, strDescription As String)
            ErrorCode = intErrorCode
            Description = strDescription
        End Sub
    End Class

    Public Class IpportReadyToSendEventArgs
        Inherits EventArgs
    End Class

End Namespace

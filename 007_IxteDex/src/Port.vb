' The link to the TNC: the serial port, or a TCP connection when blnUseTCP is set.
Imports System.IO.Ports
Imports System.Net.Sockets

Public Class Port

    Private objSerialPort As SerialPort
    Private objTcpClient As TcpClient

    Public Sub InitializePort()
        If blnUseTCP = False Then
            objSerialPort = New SerialPort(strSerialPort, intBaudRate, CType(intParity, Parity), intDataBits, CType(intStopBits, StopBits))
            objSerialPort.Handshake = CType(intHandshake, Handshake)
            objSerialPort.WriteTimeout = intWriteTimeout
            objSerialPort.RtsEnable = blnRTSEnabled
            objSerialPort.DtrEnable = blnDTREnabled
        End If
    End Sub

    Public Function Connect() As Boolean
        Try
            If blnUseTCP Then
                objTcpClient = New TcpClient()
                objTcpClient.Connect(strIPAddress, intIPPort)
            Else
                objSerialPort.Open()
            End If
            Return True
        Catch ex As Exception
            Trace.WriteLine("[Port.Connect] " & ex.Message)
            Disconnect()
            Return False
        End Try
    End Function

    Public Sub Disconnect()
        If objTcpClient IsNot Nothing Then objTcpClient.Close()
        objTcpClient = Nothing
        If objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen Then objSerialPort.Close()
    End Sub

    Public Sub Close()
        Disconnect()
    End Sub

    Public Function IsOpen() As Boolean
        If blnUseTCP Then Return objTcpClient IsNot Nothing AndAlso objTcpClient.Connected
        Return objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen
    End Function

    Public Sub Write(ByVal bytData() As Byte)
        If Not IsOpen() Then Exit Sub
        If blnUseTCP Then
            objTcpClient.GetStream.Write(bytData, 0, bytData.Length)
        Else
            objSerialPort.Write(bytData, 0, bytData.Length)
        End If
    End Sub
    Public Sub Write(ByVal strData As String)
        Write(Text.Encoding.ASCII.GetBytes(strData))
    End Sub
    Public Sub Write(ByVal chrData As Char)
        Write(CStr(chrData))
    End Sub

    ' Returns what has arrived, or Nothing when no byte is waiting.
    Public Function Read() As Byte()
        Dim bytBuffer() As Byte
        Dim intCount As Integer
        If Not IsOpen() Then Return Nothing
        If blnUseTCP Then
            If objTcpClient.Available = 0 Then
                ' A socket that polls readable with no byte waiting was closed by the other end.
                If objTcpClient.Client.Poll(0, SelectMode.SelectRead) AndAlso objTcpClient.Available = 0 Then Disconnect()
                Return Nothing
            End If
            ReDim bytBuffer(objTcpClient.Available - 1)
            intCount = objTcpClient.GetStream.Read(bytBuffer, 0, bytBuffer.Length)
        Else
            If objSerialPort.BytesToRead = 0 Then Return Nothing
            ReDim bytBuffer(objSerialPort.BytesToRead - 1)
            intCount = objSerialPort.Read(bytBuffer, 0, bytBuffer.Length)
        End If
        ReDim Preserve bytBuffer(intCount - 1)
        Return bytBuffer
    End Function

End Class

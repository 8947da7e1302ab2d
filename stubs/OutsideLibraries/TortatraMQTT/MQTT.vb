' Stand-in for the TortatraMQTT library (the maker's, not served by any registry): the report classes
' SOLRITRA Express serializes, and an MQTT 3.1.1 client that publishes one message (QoS 0) per call:
' CONNECT with user and password, PUBLISH, DISCONNECT over a TCP connection.
Imports System.Net.Sockets
Imports System.Text

Namespace TortatraMQTT

    Public Class ExceptionReport
        Public Property Timestamp As String
        Public Property Callsign As String
        Public Property Gridsquare As String
        Public Property Program As String
        Public Property Version As String
        Public Property ExceptionType As String
        Public Property Message As String
        Public Property Stack As String
        Public Property OtherInformation As String
    End Class

    Public Class EventReport
        Public Property Timestamp As String
        Public Property [Event] As String
        Public Property Callsign As String
        Public Property Gridsquare As String
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Program As String
        Public Property Version As String
        Public Property OtherInformation As String
    End Class

    Public Class VersionReport
        Public Property Timestamp As String
        Public Property Callsign As String
        Public Property Gridsquare As String
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Program As String
        Public Property Version As String
        Public Property OtherInformation As String
    End Class

    Public Class MQTT
        Private ReadOnly strHost As String
        Private ReadOnly intPort As Integer
        Private ReadOnly strUser As String
        Private ReadOnly strPassword As String

        Public Sub New(strHostArg As String, intPortArg As Integer, strUserArg As String, strPasswordArg As String)
            strHost = strHostArg
            intPort = intPortArg
            strUser = strUserArg
            strPassword = strPasswordArg
        End Sub

        ' Returns "" when the broker accepted the connection and the message was sent, otherwise the error
        Public Function Publish(strTopic As String, strPayload As String) As String
            Try
                Using objClient As New TcpClient()
                    objClient.ReceiveTimeout = 10000
                    objClient.Connect(strHost, intPort)
                    Dim objStream As NetworkStream = objClient.GetStream()

                    Dim lstConnect As New List(Of Byte)
                    lstConnect.AddRange(EncodeString("MQTT"))
                    lstConnect.Add(4)                                       ' protocol level 3.1.1
                    lstConnect.Add(&HC2)                                    ' user name, password, clean session
                    lstConnect.AddRange({0, 60})                            ' keep alive seconds
                    lstConnect.AddRange(EncodeString("SOLRITRA" & Guid.NewGuid.ToString("N").Substring(0, 12)))
                    lstConnect.AddRange(EncodeString(strUser))
                    lstConnect.AddRange(EncodeString(strPassword))
                    WritePacket(objStream, &H10, lstConnect)

                    Dim bytAck(3) As Byte
                    Dim intRead As Integer = 0
                    While intRead < 4
                        Dim intCount As Integer = objStream.Read(bytAck, intRead, 4 - intRead)
                        If intCount = 0 Then Return "Connection closed by the MQTT broker"
                        intRead += intCount
                    End While
                    If bytAck(0) <> &H20 OrElse bytAck(3) <> 0 Then Return "MQTT connection refused, code " & bytAck(3).ToString

                    Dim lstPublish As New List(Of Byte)(EncodeString(strTopic))
                    lstPublish.AddRange(Encoding.UTF8.GetBytes(strPayload))
                    WritePacket(objStream, &H30, lstPublish)
                    WritePacket(objStream, &HE0, New List(Of Byte))
                End Using
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Private Shared Function EncodeString(strText As String) As Byte()
            Dim bytText() As Byte = Encoding.UTF8.GetBytes(If(strText, ""))
            Dim lstBytes As New List(Of Byte) From {CByte(bytText.Length \ 256), CByte(bytText.Length Mod 256)}
            lstBytes.AddRange(bytText)
            Return lstBytes.ToArray
        End Function

        Private Shared Sub WritePacket(objStream As NetworkStream, bytType As Byte, lstBody As List(Of Byte))
            Dim lstPacket As New List(Of Byte) From {bytType}
            Dim intLength As Integer = lstBody.Count
            Do
                Dim bytDigit As Byte = CByte(intLength Mod 128)
                intLength \= 128
                If intLength > 0 Then bytDigit = CByte(bytDigit Or 128)
                lstPacket.Add(bytDigit)
            Loop While intLength > 0
            lstPacket.AddRange(lstBody)
            objStream.Write(lstPacket.ToArray, 0, lstPacket.Count)
        End Sub
    End Class

End Namespace

Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Reads NMEA sentences from a GPS on a serial port or a TCP/IP port ("TCP/IP" as port name) on
''' a background thread. Each valid RMC sentence goes to Globals.SetGPSPosition; strGPRMC,
''' strGPSStatus and blnGPSPositionValid follow the receiver.
''' </summary>
Public Class GPS

    Private objSerialPort As SerialPort
    Private objTcpClient As TcpClient
    Private thrReader As Thread
    Private strOpenSource As String = ""

    ''' <summary>
    ''' Returns "" on success or the error text. An open connection to the same source is kept
    ''' unless blnForce is True.
    ''' </summary>
    Public Function OpenGPS(strPort As String, strBaud As String, strIPAddress As String, strIPPort As String, blnForce As Boolean) As String

        Dim strSource As String = strPort & "|" & strBaud & "|" & strIPAddress & "|" & strIPPort
        If Not blnForce AndAlso strSource = strOpenSource AndAlso thrReader IsNot Nothing AndAlso thrReader.IsAlive Then Return ""

        CloseGPS()

        Dim objReader As StreamReader
        Try
            If strPort = "TCP/IP" Then
                objTcpClient = New TcpClient(strIPAddress, CInt(strIPPort))
                objReader = New StreamReader(objTcpClient.GetStream(), Text.Encoding.ASCII)
            Else
                objSerialPort = New SerialPort(strPort, CInt(strBaud))
                objSerialPort.Open()
                objReader = New StreamReader(objSerialPort.BaseStream, Text.Encoding.ASCII)
            End If
        Catch ex As Exception
            CloseGPS()
            strGPSStatus = "GPS error: " & ex.Message
            Return ex.Message
        End Try

        strOpenSource = strSource
        strGPSStatus = "Searching for Satellites..."
        thrReader = New Thread(Sub() ReadSentences(objReader))
        thrReader.IsBackground = True
        thrReader.Start()
        Return ""

    End Function

    Public Sub CloseGPS()

        strOpenSource = ""
        blnGPSPositionValid = False
        Try
            If objTcpClient IsNot Nothing Then objTcpClient.Close()
            If objSerialPort IsNot Nothing Then objSerialPort.Close()
        Catch
        End Try
        objTcpClient = Nothing
        objSerialPort = Nothing

    End Sub

    Private Sub ReadSentences(objReader As StreamReader)

        Try
            Do
                Dim strLine As String = objReader.ReadLine()
                If strLine Is Nothing Then Exit Do
                Try
                    ProcessSentence(strLine.Trim)
                Catch
                    ' A garbled sentence is skipped
                End Try
            Loop
        Catch
        End Try
        blnGPSPositionValid = False

    End Sub

    ''' <summary>
    ''' $xxRMC,hhmmss.ss,A,llll.ll,N,yyyyy.yy,W,knots,course,ddmmyy,...*hh. A sentence with a wrong
    ''' checksum or with the same time as the last one is skipped.
    ''' </summary>
    Private Sub ProcessSentence(strSentence As String)

        If Not strSentence.StartsWith("$") OrElse strSentence.Length < 7 OrElse strSentence.Substring(3, 3) <> "RMC" Then Return

        Dim intStar As Integer = strSentence.IndexOf("*"c)
        If intStar > 0 Then
            Dim intSum As Integer = 0
            For Each chrByte As Char In strSentence.Substring(1, intStar - 1)
                intSum = intSum Xor AscW(chrByte)
            Next chrByte
            If intSum.ToString("X2") <> strSentence.Substring(intStar + 1).Trim.ToUpper Then Return
            strSentence = strSentence.Substring(0, intStar)
        End If

        Dim strFields() As String = strSentence.Split(","c)
        If strFields.Length < 9 Then Return
        If strFields(1) = strGPSlastData Then Return
        strGPSlastData = strFields(1)
        strGPRMC = strSentence

        If strFields(2) <> "A" Then
            blnGPSPositionValid = False
            strGPSStatus = "Searching for Satellites..."
            Return
        End If

        Dim objCulture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim dblLatitude As Double = Int(Double.Parse(strFields(3), objCulture) / 100)
        dblLatitude += (Double.Parse(strFields(3), objCulture) - dblLatitude * 100) / 60
        If strFields(4) = "S" Then dblLatitude = -dblLatitude
        Dim dblLongitude As Double = Int(Double.Parse(strFields(5), objCulture) / 100)
        dblLongitude += (Double.Parse(strFields(5), objCulture) - dblLongitude * 100) / 60
        If strFields(6) = "W" Then dblLongitude = -dblLongitude

        Dim dblSpeed As Double = -1
        Dim intCourse As Integer = -1
        If strFields(7) <> "" Then dblSpeed = Double.Parse(strFields(7), objCulture)
        If strFields(8) <> "" Then intCourse = CInt(Math.Floor(Double.Parse(strFields(8), objCulture))) Mod 360

        SetGPSPosition(dblLatitude, dblLongitude, dblSpeed, intCourse)

    End Sub

End Class

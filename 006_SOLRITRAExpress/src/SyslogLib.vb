Imports System.Net.Sockets
Imports System.Text

Namespace SyslogLib

    ''' <summary>
    ''' Syslog severities (RFC 5424).
    ''' </summary>
    Public Enum SyslogSeverity
        Emergency = 0
        Alert = 1
        Critical = 2
        [Error] = 3
        Warning = 4
        Notice = 5
        Informational = 6
        Debug = 7
    End Enum

    ''' <summary>
    ''' Sends queued lines as UDP syslog datagrams (facility user) to one host from a background
    ''' thread, so callers never wait on the network.
    ''' </summary>
    Public Class Syslog

        Private ReadOnly strHost As String
        Private ReadOnly intPort As Integer
        Private ReadOnly strAppName As String
        Private ReadOnly queSend As New Concurrent.BlockingCollection(Of String)
        Private ReadOnly thrSend As Threading.Thread

        Public Sub New(strSyslogHost As String, intSyslogPort As Integer, strApplication As String)
            strHost = strSyslogHost
            intPort = intSyslogPort
            strAppName = strApplication.Replace(" ", "")
            thrSend = New Threading.Thread(AddressOf SendLoop)
            thrSend.IsBackground = True
            thrSend.Start()
        End Sub

        Public Sub Queue(strText As String, enmSeverity As SyslogSeverity)
            ' Priority = facility user (1) * 8 + severity
            If Not queSend.IsAddingCompleted Then
                queSend.Add("<" & (8 + CInt(enmSeverity)).ToString & ">" & Date.Now.ToString("MMM dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & " " & Environment.MachineName & " " & strAppName & ": " & strText)
            End If
        End Sub

        ''' <summary>
        ''' Stops taking lines and gives the sender up to intSeconds to send what is queued.
        ''' </summary>
        Public Sub Close(intSeconds As Integer)
            queSend.CompleteAdding()
            thrSend.Join(intSeconds * 1000)
        End Sub

        Private Sub SendLoop()
            Using objUdp As New UdpClient()
                For Each strLine As String In queSend.GetConsumingEnumerable()
                    Try
                        Dim bytLine() As Byte = Encoding.UTF8.GetBytes(strLine)
                        objUdp.Send(bytLine, bytLine.Length, strHost, intPort)
                    Catch
                    End Try
                Next strLine
            End Using
        End Sub

    End Class

End Namespace

Partial Public Module Globals

    ''' <summary>
    ''' Sends a line to the syslog host named by "Syslog Host" and "Syslog Port" under
    ''' [Properties] in the INI file. With no host set nothing is sent.
    ''' </summary>
    Public Sub QueueSysLog(strText As String, enmSeverity As SyslogLib.SyslogSeverity)

        If objTortatraSyslog Is Nothing Then
            If objINIFile Is Nothing Then Return
            Dim strHost As String = objINIFile.GetString("Properties", "Syslog Host", "").Trim
            If strHost = "" Then Return
            objTortatraSyslog = New SyslogLib.Syslog(strHost, objINIFile.GetInteger("Properties", "Syslog Port", 514), Application.ProductName)
        End If
        objTortatraSyslog.Queue(strText, enmSeverity)

    End Sub

    Public Sub CloseSysLog(intSeconds As Integer)

        If objTortatraSyslog IsNot Nothing Then
            objTortatraSyslog.Close(intSeconds)
            objTortatraSyslog = Nothing
        End If

    End Sub

End Module

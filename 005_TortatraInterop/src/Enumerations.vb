Imports System.Net.Security
Imports System.Net.Sockets

''' <summary>
''' Constants, codes and small result classes shared by the interop and its callers.
''' </summary>
Public Class Enumerations

    ' Frequency limits (Hz) of the channel lists asked of the gateway channel report
    Public Const intFrequencyMinHF As Integer = 1800000
    Public Const intFrequencyMaxHF As Integer = 30000000
    Public Const intFrequencyMinVHF As Integer = 30000000
    Public Const intFrequencyMaxVHF As Integer = 1300000000

    ' Mode codes asked for: packet 1200 to 38400 baud and Vara FM (51, 52) on VHF; Pactor, WINMOR, ARDOP and VARA on HF
    Public Const strModesVHF As String = "0,1,2,3,4,5,51,52"
    Public Const strModesHF As String = "11,12,13,14,15,16,17,18,19,20,21,22,40,41,42,43,44,50,53,54"

    ''' <summary>
    ''' Result of AccountExists.
    ''' </summary>
    Public Enum AccountValidationCodes
        ACCOUNT_VALID
        ACCOUNT_NOT_FOUND
        SERVER_ERROR
    End Enum

    ''' <summary>
    ''' A position; when blnValid is False, strError tells why.
    ''' </summary>
    Public Class LatitudeLongitude
        Public blnValid As Boolean
        Public dblLatitude As Double
        Public dblLongitude As Double
        Public strError As String = ""
    End Class

    ''' <summary>
    ''' An open link to the message server's telnet port: objTcpClient and objSSL on the SSL port,
    ''' objIPPort on the plain port.
    ''' </summary>
    Public Class CMSconnection
        Public strCMSIP As String = ""
        Public strCMSName As String = ""
        Public strCMSCity As String = ""
        Public blnSSL As Boolean
        Public objTcpClient As TcpClient
        Public objSSL As SslStream
        Public objIPPort As nsoftware.IPWorks.Ipport

        Public Sub Close()
            If objSSL IsNot Nothing Then objSSL.Close()
            If objTcpClient IsNot Nothing Then objTcpClient.Close()
            If objIPPort IsNot Nothing Then objIPPort.Connected = False
        End Sub
    End Class

End Class

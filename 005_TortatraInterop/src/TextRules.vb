Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Dates, message headers, the gateway channel report and mode codes.
''' </summary>
Partial Public Class TortatraInterop

    Private Shared ReadOnly rgxEncodedWord As New Regex("=\?([^?]+)\?([BbQq])\?([^?]*)\?=")
    Private Shared ReadOnly strDangerousTypes() As String = {".exe", ".com", ".bat", ".cmd", ".scr", ".pif", ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh",
        ".msi", ".msp", ".cpl", ".hta", ".jar", ".ps1", ".reg", ".lnk", ".dll"}

    ''' <summary>
    ''' Reads a date in any common form (invariant, local, or compact yyyyMMdd[HHmm[ss]]), else
    ''' returns dttDefault.
    ''' </summary>
    Public Function ParseGeneralDate(strDate As String, dttDefault As Date) As Date
        Dim dttResult As Date
        If strDate Is Nothing Then Return dttDefault
        strDate = strDate.Trim
        If Date.TryParse(strDate, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dttResult) Then Return dttResult
        If Date.TryParse(strDate, dttResult) Then Return dttResult
        If Date.TryParseExact(strDate, {"yyyyMMddHHmmss", "yyyyMMddHHmm", "yyyyMMdd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dttResult) Then Return dttResult
        Return dttDefault
    End Function

    ''' <summary>
    ''' A header with other than ASCII text becomes an RFC 2047 encoded word (UTF-8, base64).
    ''' </summary>
    Public Function EncodeHeader(strHeader As String) As String
        If strHeader Is Nothing OrElse strHeader.All(Function(c) AscW(c) < 128) Then Return strHeader
        Return "=?UTF-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(strHeader)) & "?="
    End Function

    ''' <summary>
    ''' Replaces RFC 2047 encoded words (B or Q) by their text; blanks between two encoded words go.
    ''' </summary>
    Public Function DecodeHeader(strHeader As String) As String
        If strHeader Is Nothing Then Return strHeader
        strHeader = Regex.Replace(strHeader, "(\?=)\s+(=\?)", "$1$2")
        Return rgxEncodedWord.Replace(strHeader, AddressOf DecodeWord)
    End Function

    Private Function DecodeWord(objMatch As Match) As String
        Try
            Dim objEncoding As Encoding = Encoding.GetEncoding(objMatch.Groups(1).Value)
            Dim strText As String = objMatch.Groups(3).Value
            If objMatch.Groups(2).Value.ToUpper = "B" Then Return objEncoding.GetString(Convert.FromBase64String(strText))
            Dim lstBytes As New List(Of Byte)
            Dim intIndex As Integer = 0
            While intIndex < strText.Length
                If strText(intIndex) = "_"c Then
                    lstBytes.Add(32)
                ElseIf strText(intIndex) = "="c AndAlso intIndex + 2 < strText.Length Then
                    lstBytes.Add(Convert.ToByte(strText.Substring(intIndex + 1, 2), 16))
                    intIndex += 2
                Else
                    lstBytes.Add(CByte(AscW(strText(intIndex))))
                End If
                intIndex += 1
            End While
            Return objEncoding.GetString(lstBytes.ToArray)
        Catch
            Return objMatch.Value
        End Try
    End Function

    ''' <summary>
    ''' The channels of a gateway channel report ({"Channels":[...]}); an empty list if it can't be read.
    ''' </summary>
    Public Function DecodeChannelReport(strJson As String) As List(Of TortatraServiceClasses.GatewayChannelReportRecord)
        Try
            Dim objReport = JsonSerializer(Of TortatraServiceClasses.GatewayChannelReport).DeSerialize(strJson)
            If objReport IsNot Nothing AndAlso objReport.Channels IsNot Nothing Then Return objReport.Channels
        Catch ex As Exception
            LastError = ex.Message
        End Try
        Return New List(Of TortatraServiceClasses.GatewayChannelReportRecord)
    End Function

    ''' <summary>
    ''' Packet mode codes 0 to 5 are 1200 to 38400 baud; other codes give 0.
    ''' </summary>
    Public Function ModeToBaud(intMode As Integer) As Integer
        Select Case intMode
            Case 0 : Return 1200
            Case 1 : Return 2400
            Case 2 : Return 4800
            Case 3 : Return 9600
            Case 4 : Return 19200
            Case 5 : Return 38400
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Occupied bandwidth (Hz) of an HF mode code; 0 if unknown.
    ''' </summary>
    Public Function SignalWidth(intMode As Integer) As Integer
        Select Case intMode
            Case 11 To 16 : Return 500            ' Pactor 1 to 3
            Case 17 To 20 : Return 2400           ' Pactor 4
            Case 21 : Return 500                  ' WINMOR 500
            Case 22 : Return 1600                 ' WINMOR 1600
            Case 40 : Return 200                  ' ARDOP 200
            Case 41 : Return 500
            Case 42 : Return 1000
            Case 43, 44 : Return 2000
            Case 50 : Return 2300                 ' VARA
            Case 53 : Return 500                  ' VARA 500
            Case 54 : Return 2750                 ' VARA 2750
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Returns why an attachment of this type is refused (a program or script), else "".
    ''' </summary>
    Public Function CheckDangerousFileType(strFileName As String) As String
        Dim strExtension As String = Path.GetExtension(If(strFileName, "")).ToLower
        If strDangerousTypes.Contains(strExtension) Then Return "Files of type " & strExtension & " can carry programs and are not accepted."
        Return ""
    End Function

    ''' <summary>
    ''' Values stored by earlier versions in their own encrypted form. That form is not known here,
    ''' so this throws; the callers log it and treat the value as not set. Current values use the
    ''' program's own stored-string encryption.
    ''' </summary>
    Public Function DecryptString(strEncrypted As String, strKey As String) As String
        Throw New NotSupportedException("Values stored in the legacy encrypted form can't be read; enter them again.")
    End Function

End Class

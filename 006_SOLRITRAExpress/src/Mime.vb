Imports System.Text

' MIME coding of a message (Message.EncodeMime and Message.DecodeMime): the header lines the message
' built, a text body in quoted-printable and the attachments in base64 parts of a multipart/mixed body.
Public Class MimeEncoder
    Public MessageId As String = ""
    Public Header As String = ""
    Public Attachments As List(Of Attachment)
    Public Mime As String = ""
    Private strBody As String = ""

    Public Sub AddMessageBody(strText As String)
        strBody = If(strText, "")
    End Sub

    Public Function EncodeMime() As Boolean
        Try
            ' Latin-1 when every character fits in it, otherwise UTF-8
            Dim objEncoding As Encoding = Encoding.GetEncoding("iso-8859-1")
            If strBody.Any(Function(c) AscW(c) > 255) Then objEncoding = Encoding.UTF8
            Dim strTextPart As String = "Content-Type: text/plain; charset=""" & objEncoding.WebName & """" & vbCrLf &
                "Content-Transfer-Encoding: quoted-printable" & vbCrLf & vbCrLf & EncodeQuotedPrintable(objEncoding.GetBytes(strBody))

            Dim sbdMime As New StringBuilder(Header)
            sbdMime.Append("MIME-Version: 1.0" & vbCrLf)
            If Attachments Is Nothing OrElse Attachments.Count = 0 Then
                sbdMime.Append(strTextPart)
            Else
                Dim strBoundary As String = "boundary" & Guid.NewGuid.ToString("N")
                sbdMime.Append("Content-Type: multipart/mixed; boundary=""" & strBoundary & """" & vbCrLf & vbCrLf)
                sbdMime.Append("--" & strBoundary & vbCrLf & strTextPart & vbCrLf)
                For Each objAttachment As Attachment In Attachments
                    sbdMime.Append("--" & strBoundary & vbCrLf)
                    sbdMime.Append("Content-Type: application/octet-stream; name=""" & objAttachment.FileName & """" & vbCrLf)
                    sbdMime.Append("Content-Transfer-Encoding: base64" & vbCrLf)
                    sbdMime.Append("Content-Disposition: attachment; filename=""" & objAttachment.FileName & """" & vbCrLf & vbCrLf)
                    sbdMime.Append(Convert.ToBase64String(If(objAttachment.Image, New Byte() {}), Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
                Next
                sbdMime.Append("--" & strBoundary & "--" & vbCrLf)
            End If
            Mime = sbdMime.ToString
            Return True
        Catch ex As Exception
            Exceptions("[MimeEncoder.EncodeMime] " & ex.Message, True)
            Return False
        End Try
    End Function

    Public Sub Close()
        Attachments = Nothing
    End Sub

    Private Shared Function EncodeQuotedPrintable(bytText() As Byte) As String
        Dim sbdText As New StringBuilder
        Dim intLineLength As Integer = 0
        For intIndex As Integer = 0 To bytText.Length - 1
            Dim bytChar As Byte = bytText(intIndex)
            Dim strOut As String
            If bytChar = 13 AndAlso intIndex + 1 < bytText.Length AndAlso bytText(intIndex + 1) = 10 Then
                sbdText.Append(vbCrLf)
                intLineLength = 0
                intIndex += 1
                Continue For
            ElseIf (bytChar >= 33 AndAlso bytChar <= 126 AndAlso bytChar <> 61) OrElse
                ((bytChar = 32 OrElse bytChar = 9) AndAlso intIndex + 1 < bytText.Length AndAlso bytText(intIndex + 1) <> 13) Then
                strOut = ChrW(bytChar)
            Else
                strOut = "=" & bytChar.ToString("X2")
            End If
            If intLineLength + strOut.Length > 75 Then
                sbdText.Append("=" & vbCrLf)
                intLineLength = 0
            End If
            sbdText.Append(strOut)
            intLineLength += strOut.Length
        Next
        Return sbdText.ToString
    End Function
End Class

Public Class MimeDecoder
    Public Header As String = ""
    Public Body As String = ""
    Public AttachmentCollection As New List(Of Attachment)

    ' Takes the header block, the first plain text part as the body, and every part with a file name as an attachment
    Public Function DecodeMime(strMime As String) As Boolean
        Try
            Header = ""
            Body = ""
            AttachmentCollection.Clear()
            strMime = strMime.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            Dim strContent As String = ""
            Header = SplitPart(strMime, strContent)
            If Header = "" Then Return False
            DecodePart(Header, strContent)
            Return True
        Catch ex As Exception
            Exceptions("[MimeDecoder.DecodeMime] " & ex.Message, True)
            Return False
        End Try
    End Function

    Public Sub Close()
        AttachmentCollection = Nothing
    End Sub

    ' Returns the header block (ending in CRLF) and puts what follows the blank line into strContent
    Private Shared Function SplitPart(strPart As String, ByRef strContent As String) As String
        Dim intBlank As Integer = strPart.IndexOf(vbCrLf & vbCrLf)
        If intBlank < 0 Then
            strContent = ""
            Return strPart
        End If
        strContent = strPart.Substring(intBlank + 4)
        Return strPart.Substring(0, intBlank + 2)
    End Function

    Private Sub DecodePart(strHeader As String, strContent As String)
        Dim strType As String = GetField(strHeader, "Content-Type")
        Dim strFileName As String = GetParameter(GetField(strHeader, "Content-Disposition"), "filename")
        If strFileName = "" Then strFileName = GetParameter(strType, "name")

        If strType.StartsWith("multipart/", StringComparison.OrdinalIgnoreCase) Then
            Dim strDelimiter As String = vbCrLf & "--" & GetParameter(strType, "boundary")
            Dim strParts() As String = (vbCrLf & strContent).Split({strDelimiter}, StringSplitOptions.None)
            ' strParts(0) is the preamble; a part that starts with "--" follows the closing delimiter
            For intIndex As Integer = 1 To strParts.Length - 1
                If strParts(intIndex).StartsWith("--") Then Exit For
                Dim strPart As String = strParts(intIndex).Substring(strParts(intIndex).IndexOf(vbCrLf) + 2)
                Dim strPartContent As String = ""
                Dim strPartHeader As String = SplitPart(strPart, strPartContent)
                If strPart.StartsWith(vbCrLf) Then
                    strPartHeader = ""
                    strPartContent = strPart.Substring(2)
                End If
                DecodePart(strPartHeader, strPartContent)
            Next
            Return
        End If

        Dim bytContent() As Byte = DecodeContent(GetField(strHeader, "Content-Transfer-Encoding"), strContent)
        If strFileName <> "" Then
            Dim objAttachment As New Attachment
            objAttachment.FileName = strFileName
            objAttachment.Image = bytContent
            objAttachment.FileSize = bytContent.Length
            AttachmentCollection.Add(objAttachment)
        ElseIf Body = "" AndAlso (strType = "" OrElse strType.StartsWith("text/plain", StringComparison.OrdinalIgnoreCase)) Then
            Dim objEncoding As Encoding = Encoding.GetEncoding("iso-8859-1")
            Dim strCharset As String = GetParameter(strType, "charset")
            If strCharset <> "" Then
                Try
                    objEncoding = Encoding.GetEncoding(strCharset)
                Catch
                End Try
            End If
            Body = objEncoding.GetString(bytContent)
        End If
    End Sub

    Private Shared Function DecodeContent(strEncoding As String, strContent As String) As Byte()
        Dim objLatin1 As Encoding = Encoding.GetEncoding("iso-8859-1")
        Select Case strEncoding.Trim.ToLower
            Case "base64"
                Return Convert.FromBase64String(New String(strContent.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray))
            Case "quoted-printable"
                Dim lstBytes As New List(Of Byte)
                Dim intIndex As Integer = 0
                While intIndex < strContent.Length
                    Dim chrText As Char = strContent(intIndex)
                    If chrText = "="c AndAlso strContent.Substring(intIndex + 1).StartsWith(vbCrLf) Then
                        intIndex += 3
                        Continue While
                    ElseIf chrText = "="c AndAlso intIndex + 2 < strContent.Length AndAlso Uri.IsHexDigit(strContent(intIndex + 1)) AndAlso Uri.IsHexDigit(strContent(intIndex + 2)) Then
                        lstBytes.Add(Convert.ToByte(strContent.Substring(intIndex + 1, 2), 16))
                        intIndex += 3
                        Continue While
                    End If
                    lstBytes.AddRange(objLatin1.GetBytes(chrText))
                    intIndex += 1
                End While
                Return lstBytes.ToArray
            Case Else
                Return objLatin1.GetBytes(strContent)
        End Select
    End Function

    ' The value of a header field, continuation lines joined
    Private Shared Function GetField(strHeader As String, strName As String) As String
        Dim strLines() As String = strHeader.Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ").Split({vbCrLf}, StringSplitOptions.None)
        For Each strLine As String In strLines
            If strLine.StartsWith(strName & ":", StringComparison.OrdinalIgnoreCase) Then Return strLine.Substring(strName.Length + 1).Trim
        Next
        Return ""
    End Function

    ' A parameter such as boundary="..." of a field value
    Private Shared Function GetParameter(strField As String, strName As String) As String
        For Each strParameter As String In strField.Split(";"c)
            Dim intEquals As Integer = strParameter.IndexOf("="c)
            If intEquals > 0 AndAlso strParameter.Substring(0, intEquals).Trim.Equals(strName, StringComparison.OrdinalIgnoreCase) Then
                Return strParameter.Substring(intEquals + 1).Trim.Trim(""""c)
            End If
        Next
        Return ""
    End Function
End Class

Option Compare Text

''' <summary>
''' Fills tags in template text and in HTML forms. A tag is a name between an opening and a
''' closing delimiter, such as &lt;msgsender&gt; in a template or {msgsender} in a form. The name
''' (trimmed, any case) is looked up among the variables, then with "msg" in front (so &lt;seqnum&gt;
''' gives msgseqnum), then among the fixed tags: callsign, gridsquare, utcdate, utctime,
''' localdate, localtime, dtg, version, formserver and formport.
''' </summary>
Public Class ProcessTagFields

    ''' <summary>
    ''' A tag naming nothing known is replaced by strUnknownTag, or kept as written when
    ''' strUnknownTag is empty.
    ''' </summary>
    Public Function ReplaceTagFields(strText As String, strOpen As String, strClose As String, dicVariables As Dictionary(Of String, TemplateVariable), strUnknownTag As String) As String

        If strText Is Nothing Then Return ""

        Dim sbOutput As New Text.StringBuilder
        Dim intPosition As Integer = 0

        Do
            Dim intOpen As Integer = strText.IndexOf(strOpen, intPosition, StringComparison.Ordinal)
            If intOpen < 0 Then Exit Do
            Dim intClose As Integer = strText.IndexOf(strClose, intOpen + strOpen.Length, StringComparison.Ordinal)
            If intClose < 0 Then Exit Do

            Dim strName As String = strText.Substring(intOpen + strOpen.Length, intClose - intOpen - strOpen.Length)
            Dim strValue As String = TagValue(strName.Trim.ToLower, dicVariables)
            sbOutput.Append(strText, intPosition, intOpen - intPosition)
            If strValue IsNot Nothing Then
                sbOutput.Append(strValue)
                intPosition = intClose + strClose.Length
            ElseIf strUnknownTag <> "" Then
                sbOutput.Append(strUnknownTag)
                intPosition = intClose + strClose.Length
            Else
                ' Kept as written; the search goes on after the opening delimiter
                sbOutput.Append(strOpen)
                intPosition = intOpen + strOpen.Length
            End If
        Loop

        sbOutput.Append(strText.Substring(intPosition))
        Return sbOutput.ToString

    End Function

    ''' <summary>
    ''' Returns the text of the HTML form file with its {tags} filled in, or "" when the file can't
    ''' be read.
    ''' </summary>
    Public Function ReplaceFormFields(strFormFile As String, dicVariables As Dictionary(Of String, TemplateVariable)) As String

        Try
            Return ReplaceTagFields(IO.File.ReadAllText(strFormFile), "{", "}", dicVariables, "")
        Catch ex As Exception
            Exceptions("[ProcessTagFields.ReplaceFormFields] " & strFormFile & ": " & ex.Message, True)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Writes the filled form into the callsign's Temp folder under the form's own file name and
    ''' returns the path of that file, or "" on failure.
    ''' </summary>
    Public Function ConvertFormToHtmlFile(strFormFile As String, dicVariables As Dictionary(Of String, TemplateVariable)) As String

        Dim strHtml As String = ReplaceFormFields(strFormFile, dicVariables)
        If strHtml = "" Then Return ""

        Try
            Dim strPath As String = strExecutionDirectory & CallsignAndQualifier() & "\Temp\"
            If Not IO.Directory.Exists(strPath) Then IO.Directory.CreateDirectory(strPath)
            strPath &= IO.Path.GetFileName(strFormFile.Replace("\", "/"))
            IO.File.WriteAllText(strPath, strHtml)
            Return strPath
        Catch ex As Exception
            Exceptions("[ProcessTagFields.ConvertFormToHtmlFile] " & strFormFile & ": " & ex.Message, True)
            Return ""
        End Try

    End Function

    Private Function TagValue(strName As String, dicVariables As Dictionary(Of String, TemplateVariable)) As String

        If dicVariables IsNot Nothing Then
            If dicVariables.ContainsKey(strName) Then Return dicVariables(strName).strValue
            If dicVariables.ContainsKey("msg" & strName) Then Return dicVariables("msg" & strName).strValue
        End If

        Dim dttNow As Date = Date.UtcNow
        Select Case strName
            Case "callsign" : Return CallsignAndQualifier()
            Case "gridsquare" : Return strMyGridSquare
            Case "utcdate" : Return Format(dttNow, "yyyy\/MM\/ddZ")
            Case "utctime" : Return Format(dttNow, "HH\:mmZ")
            Case "localdate" : Return Format(dttNow.ToLocalTime, "yyyy\/MM\/dd")
            Case "localtime" : Return Format(dttNow.ToLocalTime, "HH\:mm")
            Case "dtg" : Return FormatDTG(dttNow)
            Case "version" : Return Application.ProductVersion
            Case "formserver" : Return strFormServer
            Case "formport" : Return strFormPort
        End Select

        Return Nothing

    End Function

End Class

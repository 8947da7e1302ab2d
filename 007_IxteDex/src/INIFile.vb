' The INI file of IxteDex: [Section] lines and Key=Value lines, names matched without case.
Public Class INIFile

    Private strFilePath As String
    Private dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal strFileName As String)
        Dim strSection As String = ""
        strFilePath = strFileName
        If IO.File.Exists(strFilePath) Then
            For Each strLine As String In IO.File.ReadAllLines(strFilePath)
                strLine = strLine.Trim
                If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                    strSection = strLine.Substring(1, strLine.Length - 2)
                ElseIf strLine.IndexOf("=") > 0 Then
                    WriteString(strSection, strLine.Substring(0, strLine.IndexOf("=")).Trim, strLine.Substring(strLine.IndexOf("=") + 1).Trim)
                End If
            Next
        End If
    End Sub

    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        If dicSections.ContainsKey(strSection) AndAlso dicSections(strSection).ContainsKey(strKey) Then
            Return dicSections(strSection)(strKey)
        End If
        Return strDefault
    End Function
    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Dim intValue As Integer
        If Integer.TryParse(GetString(strSection, strKey, ""), intValue) Then Return intValue
        Return intDefault
    End Function
    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Dim blnValue As Boolean
        If Boolean.TryParse(GetString(strSection, strKey, ""), blnValue) Then Return blnValue
        Return blnDefault
    End Function

    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        If Not dicSections.ContainsKey(strSection) Then
            dicSections.Add(strSection, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        End If
        dicSections(strSection)(strKey) = strValue
    End Sub
    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteString(strSection, strKey, intValue.ToString)
    End Sub
    Public Sub WriteBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnValue As Boolean)
        WriteString(strSection, strKey, blnValue.ToString)
    End Sub

    Public Sub Flush()
        Dim strOutput As New Text.StringBuilder
        For Each kvpSection As KeyValuePair(Of String, Dictionary(Of String, String)) In dicSections
            strOutput.AppendLine("[" & kvpSection.Key & "]")
            For Each kvpKey As KeyValuePair(Of String, String) In kvpSection.Value
                strOutput.AppendLine(kvpKey.Key & "=" & kvpKey.Value)
            Next
        Next
        IO.File.WriteAllText(strFilePath, strOutput.ToString)
    End Sub

End Class

Imports System.Text.RegularExpressions

''' <summary>
''' Fetches the current solar flux index (SFI) from a space-weather report that states it as
''' "Solar flux NNN" (the WWV report by default; SFIsite is the setting).
''' </summary>
Public Class SFIhelper

    Public Shared Property SFIsite As String = "https://services.swpc.noaa.gov/text/wwv.txt"

    Private strErrorMessage As String = ""
    Private objClient As WebClientExtended

    ''' <summary>
    ''' The SFI as text, or "" (see GetErrorMessage). strDirectory is the program's folder.
    ''' </summary>
    Public Function GetSFI(strDirectory As String, dblMaxWaitSeconds As Double) As String
        Try
            objClient = New WebClientExtended With {.Timeout = CInt(dblMaxWaitSeconds * 1000)}
            Dim objMatch As Match = Regex.Match(objClient.DownloadString(SFIsite), "Solar flux\s+([0-9]+)", RegexOptions.IgnoreCase)
            If objMatch.Success Then Return objMatch.Groups(1).Value
            strErrorMessage = "No solar flux in the report from " & SFIsite
        Catch ex As Exception
            strErrorMessage = ex.Message
        End Try
        Return ""
    End Function

    Public Function GetSFIsite() As String
        Return SFIsite
    End Function

    Public Function GetErrorMessage() As String
        Return strErrorMessage
    End Function

    Public Sub Close()
        If objClient IsNot Nothing Then objClient.Dispose()
        objClient = Nothing
    End Sub

End Class

Option Compare Text
Imports System.Text
Imports System.Security.Cryptography


Public Class RegistrationHelper

    Private Const RegKeySeed As String = "WINMOR - "    ' DO NOT CHANGE - ever!

    Public Function IsValidRegistrationKey(ByVal strCallsign As String, ByVal strKey As String) As Boolean
        Return GenerateWinmorKey(strCallsign) = strKey
    End Function

    Public Shared Function GenerateWinmorKey(ByVal strCallsign As String) As String
        Return GenerateKey(strCallsign, RegKeySeed)
    End Function

    Private Shared Function GenerateKey(ByVal strCallsign As String, ByVal strSeedText As String) As String
        ' Produces a uniquely hashed character string based on a given Callsign string
        ' If a problem is encounted a descriptive string is returned (instead of a hashed value)

        If String.IsNullOrEmpty(strCallsign) Then
            Return "MISSING CALLSIGN"
        End If

        ' Extract and Trim the Callsign from any preceding or trailing info
        strCallsign = strCallsign.ToUpper
        If strCallsign.Contains("-") Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf("-"))

        ' Confirm we are working with a valid Callsign character sequence
        If Not Globals.IsValidCallsign(strCallsign) Then
            Return "INVALID CALLSIGN"
        End If

        ' Put Callsign into Seed text and generate a hash based on this seed text
        Dim strKey As String = strSeedText & strCallsign
        ' Hash twice and return the key
        Return GenerateHash(GenerateHash(strKey))

    End Function

    Private Shared Function GenerateHash(ByVal SourceText As String) As String

        ' Create a byte array from source data.
        Dim tmpSource() As Byte = ASCIIEncoding.ASCII.GetBytes(SourceText)
        ' Compute hash based on source data.
        Dim tmpHash() As Byte = New MD5CryptoServiceProvider().ComputeHash(tmpSource)
        Return BitConverter.ToString(tmpHash).Replace("-", "")
    End Function


End Class

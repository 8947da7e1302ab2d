Imports System.Text.RegularExpressions

''' <summary>
''' Callsign, tactical-address and grid-square rules. Callsigns are the ITU form (prefix, digit,
''' suffix of up to four letters) with an optional SSID -0 to -15.
''' </summary>
Partial Public Class TortatraInterop

    Private Shared ReadOnly rgxCallsign As New Regex("^([A-Z]{1,3}|[0-9][A-Z]{1,2}|[A-Z][0-9][A-Z]?)[0-9]{1,2}[A-Z]{1,4}(-([0-9]|1[0-5]))?$")
    ' MARS and SHARES callsigns: three letters and a digit, or two letters, two digits, two letters
    Private Shared ReadOnly rgxSHARESorMARS As New Regex("^([A-Z]{3}[0-9]|[A-Z]{2}[0-9]{2}[A-Z]{2})")
    Private Shared ReadOnly rgxUSHam As New Regex("^([KNW][A-Z]?|A[A-L])[0-9][A-Z]{1,3}$")
    Private Shared ReadOnly rgxCanadian As New Regex("^(V[A-GOY]|C[F-KYZ]|X[J-O])[0-9][A-Z]{1,3}$")
    Private Shared ReadOnly rgxMexican As New Regex("^(X[A-I]|4[A-C]|6[D-J])[0-9][A-Z]{1,3}$")
    Private Shared ReadOnly rgxTactical As New Regex("^[A-Z][A-Z0-9_-]*$")
    Private Shared ReadOnly rgxGridSquare As New Regex("^[A-R]{2}[0-9]{2}([A-X]{2}([0-9]{2})?)?$")

    Public Function IsValidCallsign(strCallsign As String) As Boolean
        If strCallsign Is Nothing Then Return False
        Return rgxCallsign.IsMatch(strCallsign.Trim.ToUpper)
    End Function

    ''' <summary>
    ''' Returns "" for a valid callsign, else why it is not one.
    ''' </summary>
    Public Function ValidateCallsign(strCallsign As String) As String
        If IsValidCallsign(strCallsign) Then Return ""
        Return "A callsign is a prefix, a digit and a suffix of up to four letters, optionally followed by -1 to -15."
    End Function

    Public Function IsUSHAMCallSign(strCallsign As String) As Boolean
        Return rgxUSHam.IsMatch(BaseCallsign(strCallsign))
    End Function

    Public Function IsCanadianCallSign(strCallsign As String) As Boolean
        Return rgxCanadian.IsMatch(BaseCallsign(strCallsign))
    End Function

    Public Function IsMexicanCallSign(strCallsign As String) As Boolean
        Return rgxMexican.IsMatch(BaseCallsign(strCallsign))
    End Function

    Public Function NorthAmericanCallsign(strCallsign As String) As Boolean
        Return IsUSHAMCallSign(strCallsign) OrElse IsCanadianCallSign(strCallsign) OrElse IsMexicanCallSign(strCallsign)
    End Function

    Public Function IsValidSHARESCallsign(strCallsign As String) As Boolean
        Return IsSHARESorMARScallsign(strCallsign)
    End Function

    Public Function IsSHARESorMARScallsign(strCallsign As String) As Boolean
        Return IsValidCallsign(strCallsign) AndAlso rgxSHARESorMARS.IsMatch(BaseCallsign(strCallsign))
    End Function

    ''' <summary>
    ''' True if SHARES is among the space-separated service codes.
    ''' </summary>
    Public Function IsSHARESServiceCode(strServiceCodes As String) As Boolean
        If strServiceCodes Is Nothing Then Return False
        Return strServiceCodes.ToUpper.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Contains("SHARES")
    End Function

    ''' <summary>
    ''' Anything addressed over the radio network that is not a callsign or an e-mail address.
    ''' </summary>
    Public Function IsTacticalAddress(strAddress As String) As Boolean
        If strAddress Is Nothing OrElse strAddress.Trim = "" Then Return False
        Return Not strAddress.Contains("@") AndAlso Not IsValidCallsign(strAddress)
    End Function

    Public Function IsValidTacticalAddress(strAddress As String, blnAllowSystem As Boolean, intMaxLen As Integer) As Boolean
        Return ValidateTacticalAddress(strAddress, blnAllowSystem, intMaxLen) = ""
    End Function

    ''' <summary>
    ''' Returns "" for a valid tactical address: 3 to intMaxLen letters, digits, hyphens or
    ''' underscores, starting with a letter, not shaped like a callsign, and a system address
    ''' (SYSTEM..., SERVICE...) only if blnAllowSystem.
    ''' </summary>
    Public Function ValidateTacticalAddress(strAddress As String, blnAllowSystem As Boolean, intMaxLen As Integer) As String
        Dim strUpper As String = If(strAddress, "").Trim.ToUpper
        If strUpper.Length < 3 Then Return "A tactical address has at least 3 characters."
        If strUpper.Length > intMaxLen Then Return "A tactical address has at most " & intMaxLen.ToString & " characters."
        If Not rgxTactical.IsMatch(strUpper) Then Return "A tactical address starts with a letter and holds only letters, digits, hyphens and underscores."
        If IsValidCallsign(strUpper) Then Return "A tactical address may not have the form of a callsign."
        If Not blnAllowSystem AndAlso (strUpper.StartsWith("SYSTEM") OrElse strUpper.StartsWith("SERVICE")) Then Return "This address is reserved for the system."
        Return ""
    End Function

    ''' <summary>
    ''' Returns "" for a Maidenhead grid square of 4, 6 or 8 characters, else the error.
    ''' </summary>
    Public Function ValidateGridSquare(strGridSquare As String) As String
        If strGridSquare IsNot Nothing AndAlso rgxGridSquare.IsMatch(strGridSquare.Trim.ToUpper) Then Return ""
        Return "A grid square is two letters A-R, two digits, and optionally two letters A-X and two digits."
    End Function

    ' The callsign without SSID, in upper case
    Private Function BaseCallsign(strCallsign As String) As String
        Return If(strCallsign, "").Trim.ToUpper.Split("-"c)(0)
    End Function

End Class

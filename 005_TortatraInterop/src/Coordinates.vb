Imports System.Text.RegularExpressions

''' <summary>
''' MGRS (on WGS84 UTM, "18T WL 12345 67890") to and from latitude/longitude.
''' </summary>
Partial Public Class TortatraInterop

    Private Const dblA As Double = 6378137.0
    Private Const dblF As Double = 1 / 298.257223563
    Private Const dblK0 As Double = 0.9996
    Private Const dblE2 As Double = dblF * (2 - dblF)
    Private Const dblEP2 As Double = dblE2 / (1 - dblE2)
    Private Const strBands As String = "CDEFGHJKLMNPQRSTUVWX"
    Private Const strRowLetters As String = "ABCDEFGHJKLMNPQRSTUV"
    Private Shared ReadOnly strColumnLetters() As String = {"ABCDEFGH", "JKLMNPQR", "STUVWXYZ"}
    Private Shared ReadOnly rgxMGRS As New Regex("^([0-9]{1,2})([C-HJ-NP-X])([A-HJ-NP-Z])([A-HJ-NP-V])([0-9]*)$")

    ''' <summary>
    ''' The MGRS reference to the metre, or "" outside 80S to 84N.
    ''' </summary>
    Public Function LatitudeLongitudeToMGRS(dblLatitude As Double, dblLongitude As Double) As String
        If dblLatitude < -80 Or dblLatitude > 84 Or dblLongitude < -180 Or dblLongitude > 180 Then Return ""
        Dim intZone As Integer = Math.Min(CInt(Math.Floor((dblLongitude + 180) / 6)) + 1, 60)
        If dblLatitude >= 56 And dblLatitude < 64 And dblLongitude >= 3 And dblLongitude < 12 Then intZone = 32
        If dblLatitude >= 72 And dblLongitude >= 0 And dblLongitude < 42 Then intZone = If(dblLongitude < 9, 31, If(dblLongitude < 21, 33, If(dblLongitude < 33, 35, 37)))
        Dim dblEasting, dblNorthing As Double
        ToUTM(dblLatitude, dblLongitude, intZone, dblEasting, dblNorthing)
        Dim intColumn As Integer = CInt(Math.Floor(dblEasting / 100000))
        Dim intRow As Integer = CInt(Math.Floor(dblNorthing / 100000)) Mod 20
        If intZone Mod 2 = 0 Then intRow = (intRow + 5) Mod 20
        Return intZone.ToString & strBands(Math.Min(CInt(Math.Floor((dblLatitude + 80) / 8)), 19)) & " " &
            strColumnLetters((intZone - 1) Mod 3)(intColumn - 1) & strRowLetters(intRow) & " " &
            (CInt(Math.Floor(dblEasting)) Mod 100000).ToString("D5") & " " & (CInt(Math.Floor(dblNorthing)) Mod 100000).ToString("D5")
    End Function

    ''' <summary>
    ''' Reads an MGRS reference (blanks allowed, 0 to 5 digits each for easting and northing).
    ''' </summary>
    Public Function MGRStoLatitudeLongitude(strMGRS As String) As Enumerations.LatitudeLongitude
        Dim objResult As New Enumerations.LatitudeLongitude
        Dim objMatch As Match = rgxMGRS.Match(If(strMGRS, "").Replace(" ", "").ToUpper)
        Dim intZone As Integer
        If objMatch.Success Then intZone = CInt(objMatch.Groups(1).Value)
        Dim strDigits As String = objMatch.Groups(5).Value
        If Not objMatch.Success OrElse intZone < 1 OrElse intZone > 60 OrElse strDigits.Length Mod 2 = 1 OrElse strDigits.Length > 10 Then
            objResult.strError = "Not an MGRS reference (zone, band, two square letters, equal numbers of easting and northing digits): " & strMGRS
            Return objResult
        End If
        Dim intColumn As Integer = strColumnLetters((intZone - 1) Mod 3).IndexOf(objMatch.Groups(3).Value)
        If intColumn < 0 Then
            objResult.strError = "The square letter " & objMatch.Groups(3).Value & " is not used in zone " & intZone.ToString & "."
            Return objResult
        End If
        Dim intRow As Integer = strRowLetters.IndexOf(objMatch.Groups(4).Value)
        If intZone Mod 2 = 0 Then intRow = (intRow + 15) Mod 20
        Dim intHalf As Integer = strDigits.Length \ 2
        Dim dblScale As Double = Math.Pow(10, 5 - intHalf)
        Dim dblEasting As Double = (intColumn + 1) * 100000.0 + If(intHalf = 0, 0, CDbl(strDigits.Substring(0, intHalf)) * dblScale)
        Dim dblNorthing As Double = intRow * 100000.0 + If(intHalf = 0, 0, CDbl(strDigits.Substring(intHalf)) * dblScale)

        ' The square letters repeat every 2000 km: take the repeat that falls in the latitude band
        Dim intBand As Integer = strBands.IndexOf(objMatch.Groups(2).Value)
        Dim dblBandEasting, dblBandNorthing As Double
        ToUTM(-80 + 8 * intBand, intZone * 6 - 183, intZone, dblBandEasting, dblBandNorthing)
        While dblNorthing < dblBandNorthing - 100000
            dblNorthing += 2000000
        End While
        If intBand < 10 Then dblNorthing -= 10000000

        FromUTM(dblEasting, dblNorthing, intZone, objResult.dblLatitude, objResult.dblLongitude)
        objResult.blnValid = True
        Return objResult
    End Function

    ''' <summary>
    ''' Address lookup needs an outside geocoding service that this program has no setting for, so
    ''' the result is always not valid.
    ''' </summary>
    Public Function AddressToCoordinates(strAddress As String) As Enumerations.LatitudeLongitude
        Return New Enumerations.LatitudeLongitude With {.strError = "No address lookup service is available for: " & strAddress}
    End Function

    ' Transverse Mercator (Snyder's series) for the zone; southern northings get the 10000 km offset
    Private Shared Sub ToUTM(dblLatitude As Double, dblLongitude As Double, intZone As Integer, ByRef dblEasting As Double, ByRef dblNorthing As Double)
        Dim dblPhi As Double = dblLatitude * Math.PI / 180
        Dim dblN As Double = dblA / Math.Sqrt(1 - dblE2 * Math.Sin(dblPhi) ^ 2)
        Dim dblT As Double = Math.Tan(dblPhi) ^ 2
        Dim dblC As Double = dblEP2 * Math.Cos(dblPhi) ^ 2
        Dim dblAA As Double = Math.Cos(dblPhi) * (dblLongitude - (intZone * 6 - 183)) * Math.PI / 180
        Dim dblM As Double = dblA * ((1 - dblE2 / 4 - 3 * dblE2 ^ 2 / 64 - 5 * dblE2 ^ 3 / 256) * dblPhi -
            (3 * dblE2 / 8 + 3 * dblE2 ^ 2 / 32 + 45 * dblE2 ^ 3 / 1024) * Math.Sin(2 * dblPhi) +
            (15 * dblE2 ^ 2 / 256 + 45 * dblE2 ^ 3 / 1024) * Math.Sin(4 * dblPhi) - (35 * dblE2 ^ 3 / 3072) * Math.Sin(6 * dblPhi))
        dblEasting = dblK0 * dblN * (dblAA + (1 - dblT + dblC) * dblAA ^ 3 / 6 + (5 - 18 * dblT + dblT ^ 2 + 72 * dblC - 58 * dblEP2) * dblAA ^ 5 / 120) + 500000
        dblNorthing = dblK0 * (dblM + dblN * Math.Tan(dblPhi) * (dblAA ^ 2 / 2 + (5 - dblT + 9 * dblC + 4 * dblC ^ 2) * dblAA ^ 4 / 24 +
            (61 - 58 * dblT + dblT ^ 2 + 600 * dblC - 330 * dblEP2) * dblAA ^ 6 / 720))
        If dblLatitude < 0 Then dblNorthing += 10000000
    End Sub

    ' Inverse of ToUTM; dblNorthing is negative south of the equator
    Private Shared Sub FromUTM(dblEasting As Double, dblNorthing As Double, intZone As Integer, ByRef dblLatitude As Double, ByRef dblLongitude As Double)
        Dim dblE1 As Double = (1 - Math.Sqrt(1 - dblE2)) / (1 + Math.Sqrt(1 - dblE2))
        Dim dblMu As Double = dblNorthing / dblK0 / (dblA * (1 - dblE2 / 4 - 3 * dblE2 ^ 2 / 64 - 5 * dblE2 ^ 3 / 256))
        Dim dblPhi1 As Double = dblMu + (3 * dblE1 / 2 - 27 * dblE1 ^ 3 / 32) * Math.Sin(2 * dblMu) +
            (21 * dblE1 ^ 2 / 16 - 55 * dblE1 ^ 4 / 32) * Math.Sin(4 * dblMu) + (151 * dblE1 ^ 3 / 96) * Math.Sin(6 * dblMu) +
            (1097 * dblE1 ^ 4 / 512) * Math.Sin(8 * dblMu)
        Dim dblN1 As Double = dblA / Math.Sqrt(1 - dblE2 * Math.Sin(dblPhi1) ^ 2)
        Dim dblT1 As Double = Math.Tan(dblPhi1) ^ 2
        Dim dblC1 As Double = dblEP2 * Math.Cos(dblPhi1) ^ 2
        Dim dblR1 As Double = dblA * (1 - dblE2) / (1 - dblE2 * Math.Sin(dblPhi1) ^ 2) ^ 1.5
        Dim dblD As Double = (dblEasting - 500000) / (dblN1 * dblK0)
        dblLatitude = (dblPhi1 - (dblN1 * Math.Tan(dblPhi1) / dblR1) * (dblD ^ 2 / 2 - (5 + 3 * dblT1 + 10 * dblC1 - 4 * dblC1 ^ 2 - 9 * dblEP2) * dblD ^ 4 / 24 +
            (61 + 90 * dblT1 + 298 * dblC1 + 45 * dblT1 ^ 2 - 252 * dblEP2 - 3 * dblC1 ^ 2) * dblD ^ 6 / 720)) * 180 / Math.PI
        dblLongitude = intZone * 6 - 183 + (dblD - (1 + 2 * dblT1 + dblC1) * dblD ^ 3 / 6 +
            (5 - 2 * dblC1 + 28 * dblT1 - 3 * dblC1 ^ 2 + 8 * dblEP2 + 24 * dblT1 ^ 2) * dblD ^ 5 / 120) / Math.Cos(dblPhi1) * 180 / Math.PI
    End Sub

End Class

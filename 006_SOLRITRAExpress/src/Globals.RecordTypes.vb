' Holds the module's shared record classes and a few helpers that turn stored settings and data
' files into usable values: restoring a saved form rectangle, building a location string from GPS,
' a specified position or the grid square, mapping a provider name to a map provider, and loading
' channel-file rows into per-callsign station entries scored by path quality.
' MakeSOLRITRADictionary builds one RMSentry per callsign, adds an HFChannel for each matching
' row, and calls SetupPathQuality to score each channel. Because of Option Compare Text, the
' string comparisons and the Select Case here ignore case.
Option Compare Text
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ServiceModel
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

Partial Public Module Globals

    'Restores a previously saved location for form on screen, defaulting to safe values if necessary
    Public Sub RestoreFormPosition(objForm As System.Windows.Forms.Form, strSectionName As String, Optional strItemName As String = "Form Position", Optional intDefWidth As Integer = 400, Optional intDefHeight As Integer = 300)

        ' The saved value is expected as "top;left;width;height". Extra fields are ignored, and
        ' Convert.ToInt32 throws if any of the first four is not numeric.
        Dim strPosition As String = objINIFile.GetString(strSectionName, strItemName, "")
        Dim intTop As Integer = 200
        Dim intLeft As Integer = 200
        Dim intWidth As Integer = intDefWidth
        Dim intHeight As Integer = intDefHeight

        If strPosition <> "" Then
            Dim strParts() As String = strPosition.Split(";"c)
            If strParts.Length >= 4 Then
                intTop = Convert.ToInt32(strParts(0))
                intLeft = Convert.ToInt32(strParts(1))
                intWidth = Convert.ToInt32(strParts(2))
                intHeight = Convert.ToInt32(strParts(3))
            End If
        End If

        ' The form is moved only when one screen fully contains the whole rectangle. Otherwise it
        ' keeps its current bounds, and even the 200,200 default is not applied. For example, the
        ' 400x300 default at 200,200 needs a single screen that spans x 200 to 600 and y 200 to
        ' 500.
        Dim objScreens() As Screen = Screen.AllScreens
        For intCount As Integer = 0 To objScreens.Length - 1
            If objScreens(intCount).Bounds.Top <= intTop And _
                objScreens(intCount).Bounds.Bottom >= intTop + intHeight And _
                objScreens(intCount).Bounds.Left <= intLeft And _
                objScreens(intCount).Bounds.Right >= intLeft + intWidth Then

                objForm.Top = intTop
                objForm.Left = intLeft
                objForm.Width = intWidth
                objForm.Height = intHeight
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Picks the first available source in priority order: sending disabled gives an empty string,
    ''' then a valid GPS fix, then the specified position-report location, then the centre of
    ''' strMyGridSquare. When blnLocationType is True, the source name is appended in parentheses.
    ''' </summary>
    Public Function MyLocation(Optional blnLocationType As Boolean = True) As String

        If Not blnSendLocation Then
            Return ""
        ElseIf strGPSLocationDecimal <> "" And blnGPSPositionValid Then
            If blnLocationType Then
                Return strGPSLocationDecimal & " (GPS)"
            Else
                Return strGPSLocationDecimal
            End If
        Else
            ' GPS was not usable, so the position falls back to the specified location when it is
            ' enabled and valid, and otherwise to the grid square.
            Dim dblLatitude As Double
            Dim dblLongitude As Double
            If blnUsePositionReportLocation And objPositionReportLocation.blnValid Then
                dblLatitude = objPositionReportLocation.dblLatitude
                dblLongitude = objPositionReportLocation.dblLongitude
            Else
                Dim objLocation As LatitudeLongitude = GridSquareToLatitudeLongitude(strMyGridSquare)
                dblLatitude = objLocation.dblLatitude
                dblLongitude = objLocation.dblLongitude
            End If

            ' Signs become hemisphere letters, so a latitude of -33.5 is written as "33.500000S".
            Dim strNS As String = "N"
            If dblLatitude < 0 Then
                dblLatitude = -dblLatitude
                strNS = "S"
            End If
            Dim strEW As String = "E"
            If dblLongitude < 0 Then
                strEW = "W"
                dblLongitude = -dblLongitude
            End If

            Dim strLocation As String = ConvertDoubleToString(dblLatitude, "0.000000") & strNS & ", " & ConvertDoubleToString(dblLongitude, "0.000000" & strEW)
            ' The suffix repeats the same test as the branch above, so the label always matches
            ' where the coordinates came from.
            If blnLocationType Then
                If blnUsePositionReportLocation And objPositionReportLocation.blnValid Then
                    strLocation &= " (Specified)"
                Else
                    strLocation &= " (Grid square)"
                End If
            End If
            Return strLocation
        End If

    End Function

    Public Class TelnetStationClass
        Public strCallsign As String
        Public strPassword As String
        Public strIPaddress As String
        Public strPort As String
        Public enmB2SessionType As B2Protocol.B2SessionType
        Public intAutoMonitorTime As Integer
        Public blnAutoSendMessages As Boolean
        Public dttLastPollingCheck As Date
        Public enmStationType As TelnetStationType

        ''' <summary>
        ''' Starts every text field empty and disables auto-monitoring and auto-sending. Only the
        ''' station type, session type and port come from the caller.
        ''' </summary>
        Public Sub New(enmType As TelnetStationType, enmSessionType As B2Protocol.B2SessionType, strDefaultPort As String)
            strCallsign = ""
            strPassword = ""
            strIPaddress = ""
            strPort = strDefaultPort
            intAutoMonitorTime = 0
            blnAutoSendMessages = False
            ' Date.MinValue is earlier than any real time.
            dttLastPollingCheck = Date.MinValue
            enmStationType = enmType
            enmB2SessionType = enmSessionType
        End Sub
    End Class

    Public Class ColorPair
        Public clrForeground As Color
        Public clrBackground As Color
    End Class

    Public Class AuxCallsign
        Public strCallsign As String = ""
        Public strPassword As String = ""
        Public strOldPassword As String = ""
        Public blnEnabled As Boolean = True
    End Class

    ''' <summary>
    ''' Carries a channel query's filters in, and the results out, through lstChannels and strError.
    ''' blnFinished starts False.
    ''' </summary>
    Public Class GatewayChannelRequestArgs
        Public intFrequencyMinimum As Integer
        Public intFrequencyMaximum As Integer
        Public strServiceCodes As String
        Public strModes As String
        Public lstChannels As List(Of TortatraServiceClasses.GatewayChannelReportRecord)
        Public strError As String = ""
        Public blnFinished As Boolean = False
    End Class

    Public Class MPSinfo
        Public strCallsign As String = ""
        Public intModeFlags As Integer = 0
        Public intNumUsers As Integer = 0
        Public strGridSquare As String = ""
        Public objRangeBearing As RangeBearing = Nothing
    End Class

    'Defines a single file system item, either a folder or a file
    Public Class FileEntry
        Public strFullFileName As String
        Public strDisplayName As String
        Public strFolder As String
        Public strExtension As String
        Public blnGlobal As Boolean
    End Class

    'Holds default template variables
    Public Class TemplateVariable
        Public strName As String
        Public strValue As String
        Public blnIncludeInXML As Boolean
    End Class

    Public Class DateRangeSelection
        Public blnUseStart As Boolean = False
        Public dttStart As Date
        Public blnUseEnd As Boolean = False
        Public dttEnd As Date

        ''' <summary>
        ''' Both bounds are inclusive, and each applies only when its flag is set. With neither flag
        ''' set, every date passes.
        ''' </summary>
        Public Function CheckDate(dttDate As Date) As Boolean

            If blnUseStart And dttDate < dttStart Then
                Return False
            ElseIf blnUseEnd And dttDate > dttEnd Then
                Return False
            Else
                Return True
            End If

        End Function

    End Class

    Public Class SOLRITRARelayInfo
        Public strCallsign As String
        Public strOptions As String
        Public strVersion As String
    End Class

    Public Class AutoForwardInfo
        Public strMessageId As String
        Public strToAddresses As String
        Public blnForwardToCMS As Boolean
    End Class

    Public Class AutoMessageServerInfo
        Public strMessageId As String
        Public strMessageServer As String
        Public blnP2P As Boolean
        Public blnSendOutbox As Boolean
        Public thrSendThread As Threading.Thread = Nothing
    End Class

    Public blnCloseWhenDone As Boolean

    ''' <summary>
    ''' blnValid is True unless the constructor is given False. The coordinates default to 0, so
    ''' check blnValid before trusting them.
    ''' </summary>
    Public Class LatitudeLongitude
        Public dblLatitude As Double = 0
        Public dblLongitude As Double = 0
        Public blnValid As Boolean
        Public enmLocSource As LocationSource = LocationSource.Unspecified

        Public Sub New(Optional blnValidArg As Boolean = True)
            blnValid = blnValidArg
        End Sub

    End Class

    ''' <summary>
    ''' Holds one station built by MakeSOLRITRADictionary. intBestPathQuality and strBestMode
    ''' describe its highest-scoring channel, and lstChannel starts empty so rows can be appended
    ''' without a null check.
    ''' </summary>
    Public Class RMSentry
        Public strCallsign As String
        Public objPosition As LatitudeLongitude
        Public blnHybrid As Boolean = False
        Public intBestPathQuality As Integer = 0
        Public strBestMode As String = ""
        Public lstChannel As List(Of HFChannel) = New List(Of HFChannel)()
    End Class

    Public Class StatusField
        Public enmStatus As YesNoUnknown
        Public strComment As String
    End Class

    Public Class RangeBearing
        Public intRange As Integer
        Public intBearing As Integer
        Public dblRange As Double
        Public dblBearing As Double
        ''' <summary>
        ''' Defaults to False, so a new RangeBearing counts as invalid until something sets it.
        ''' </summary>
        Public blnValid As Boolean = False
    End Class

    Public Class CSVColumn
        Public strColName As String
        Public blnSelected As Boolean

        Public Sub New(strIniName As String, Optional blnIniSelected As Boolean = False)
            strColName = strIniName
            blnSelected = blnIniSelected
        End Sub

    End Class

    ''' <summary>
    ''' Falls back to the Bing provider for any name not listed, including an empty one. Matching
    ''' ignores case, but otherwise the text must match exactly, including the "ArcGIS Imagry"
    ''' spelling.
    ''' </summary>
    Public Function GetMapProvider(strMapProvider As String) As GMapProvider
        Dim objMapProvider As GMapProvider = BingMapProvider.Instance

        Select Case strMapProvider
            Case "ArcGIS Imagry"
                objMapProvider = ArcGIS_Imagery_World_2D_MapProvider.Instance
            Case "ArcGIS Physical"
                objMapProvider = ArcGIS_World_Physical_MapProvider.Instance
            Case "ArcGIS Shaded Relief"
                objMapProvider = ArcGIS_World_Shaded_Relief_MapProvider.Instance
            Case "ArcGIS Streets"
                objMapProvider = ArcGIS_World_Street_MapProvider.Instance
            Case "ArcGIS Terrain"
                objMapProvider = ArcGIS_World_Terrain_Base_MapProvider.Instance
            Case "ArcGIS Topo"
                objMapProvider = ArcGIS_World_Topo_MapProvider.Instance
            Case "Bing"
                objMapProvider = BingMapProvider.Instance
            Case "Bing Hybrid"
                objMapProvider = BingHybridMapProvider.Instance
            Case "Bing Satellite"
                objMapProvider = BingSatelliteMapProvider.Instance
            Case "Google"
                objMapProvider = GoogleMapProvider.Instance
            Case "Google Hybrid"
                objMapProvider = GoogleHybridMapProvider.Instance
            Case "Google Satellite"
                objMapProvider = GoogleSatelliteMapProvider.Instance
            Case "Google Terrain"
                objMapProvider = GoogleTerrainMapProvider.Instance
            Case "Open Cycle"
                objMapProvider = OpenCycleMapProvider.Instance
            Case "Open Cycle Transport"
                objMapProvider = OpenCycleTransportMapProvider.Instance
            Case "Open Street Map"
                objMapProvider = OpenStreetMapProvider.Instance
            Case "Wiki Map"
                objMapProvider = WikiMapiaMapProvider.Instance
            ' This option returns Nothing rather than a provider, so callers must handle a null
            ' result.
            Case "(Simple map for no Internet)"
                objMapProvider = Nothing
        End Select

        Return objMapProvider
    End Function

    ''' <summary>
    ''' Reads the channel file line by line, where each row is
    ''' "call|grid|frequency|mode|hours|service". Rows are skipped when they have fewer than six
    ''' fields, an invalid grid, an unverified service code, a mode not in lstModes or, in hybrid
    ''' mode, a callsign not in dicMPS. The result is keyed by callsign in sorted order and is empty
    ''' when the file is missing.
    ''' </summary>
    Public Function MakeSOLRITRADictionary(lstModes As List(Of Integer), blnHybrid As Boolean) As SortedDictionary(Of String, RMSentry)
        Dim dicAvailableStations As New SortedDictionary(Of String, RMSentry)
        Dim dttNow As Date = Date.UtcNow
        Dim intHour As Integer = dttNow.Hour

        ' Runs once before any channel is scored by SetupPathQuality.
        CheckPathQualityIndices()

        'Load up the dictionary 
        If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") = True Then
            Dim strFileData As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
            Dim dicMPS As SortedDictionary(Of String, MPSinfo) = Nothing
            ' The available-MPS dictionary is loaded only for hybrid lookups. When blnHybrid is
            ' False, dicMPS stays Nothing and is never used.
            If blnHybrid Then dicMPS = LoadAvailableMPS(True)
            Dim stReader As StringReader = New StringReader(strFileData)
            Do
                Dim strTemp As String = stReader.ReadLine()
                ' Only the end of the text stops reading; a blank line is skipped below.
                If strTemp Is Nothing Then Exit Do
                ' Convert.ToInt32 and CInt below throw on a non-numeric frequency or mode, which
                ' ends the whole load.
                Dim strParts() As String = strTemp.Split("|"c)
                If strParts.Length < 6 Then
                    Continue Do
                End If
                Dim strCall As String = strParts(0)
                Dim strFinalCall As String = strCall
                Dim strGrid As String = strParts(1)
                Dim intFrequency As Integer = Convert.ToInt32(strParts(2))
                Dim intMode As Integer = CInt(strParts(3))
                Dim strServiceCode As String = strParts(5)
                ' A single-digit numeric service code is treated as a group reference and
                ' converted to a service code before mapping and verification.
                If strServiceCode.Length = 1 And IsNumeric(strServiceCode) Then strServiceCode = GroupReferenceToServiceCode(CInt(strParts(5)))
                Dim strHours As String = strParts(4).Replace("24/7", "00-23")

                ' Only rows for which ValidateGridSquare returns an empty string continue.
                If ValidateGridSquare(strGrid) = "" Then

                    'If hybrid SOLRITRA active and this SOLRITRA not local SOLRITRA, skip it.

                    If blnHybrid Then
                        If Not dicMPS.ContainsKey(strFinalCall) Then Continue Do
                    End If

                    strServiceCode = MapServiceCode(strServiceCode)
                    If VerifyServiceCode(strServiceCode) = False Then Continue Do

                    'See if it runs the correct type of traffic
                    If lstModes.Contains(intMode) = True Then

                        Dim objSOLRITRA As RMSentry
                        ' Repeated rows for the same callsign are merged into one entry. The
                        ' station's position comes from the grid of the first accepted row.
                        If dicAvailableStations.ContainsKey(strFinalCall) Then
                            objSOLRITRA = dicAvailableStations(strFinalCall)
                        Else
                            objSOLRITRA = New RMSentry
                            objSOLRITRA.strCallsign = strFinalCall
                            objSOLRITRA.objPosition = GridSquareToLatitudeLongitude(strGrid)
                            dicAvailableStations.Add(strFinalCall, objSOLRITRA)
                        End If
                        Dim objChan As New HFChannel
                        objChan.Callsign = strCall
                        objChan.Frequency = intFrequency
                        objChan.Mode = ModeToString(intMode)
                        objChan.GridSquare = strGrid
                        SetupPathQuality(objChan)

                        objSOLRITRA.lstChannel.Add(objChan)

                        ' Uses a strict greater-than, so ties keep the earlier channel's mode.
                        ' Because the best score starts at 0, a station whose channels all score 0
                        ' keeps strBestMode as "".
                        If objChan.PathQuality > objSOLRITRA.intBestPathQuality Then
                            objSOLRITRA.intBestPathQuality = objChan.PathQuality
                            objSOLRITRA.strBestMode = objChan.Mode
                        End If

                    End If
                End If

            Loop

        End If

        For Each objSOLRITRA As RMSentry In dicAvailableStations.Values
            ' Sorts each station's channels by descending PathQuality, so the best channel comes
            ' first.
            objSOLRITRA.lstChannel.Sort(Function(x As HFChannel, y As HFChannel) y.PathQuality.CompareTo(x.PathQuality))
        Next

        Return dicAvailableStations

    End Function

    ''' <summary>
    ''' Scores one channel by setting PathQuality and PathReliability, which stay at 0 whenever no
    ''' score can be found. Nearby stations get a score from frequency alone. Others need a
    ''' dicPathIndices entry keyed "grid.frequency" that holds 24 "|"-separated
    ''' "quality;reliability" pairs.
    ''' </summary>
    Private Sub SetupPathQuality(objChannel As HFChannel)

        objChannel.PathQuality = 0
        objChannel.PathReliability = 0

        ' With no indices loaded, the function returns before the short-range check, so even
        ' nearby stations score 0.
        If dicPathIndices.Count = 0 Then Return

        'Short range shortcuts

        Dim blnShort As Boolean = False
        ' Below 10000 on this divided scale, stations closer than 70 count as short range. At any
        ' frequency, stations closer than 50 do.
        Dim dblFrequency As Double = objChannel.Frequency / 1000.0
        Dim objBearing As RangeBearing = RangeAndBearing(objChannel.GridSquare)

        If dblFrequency < 10000 And objBearing.intRange < 70 Then
            blnShort = True
        ElseIf objBearing.intRange < 50 Then
            blnShort = True
        End If

        If blnShort Then
            ' For example, a Frequency of 7101500 becomes 7101.5. 7101.5/1500 rounds to 5, so the
            ' quality is 101 - 5 = 96, and the cap of 100 only applies at the lowest frequencies.
            objChannel.PathQuality = Math.Min(100, 101 - CInt(dblFrequency / 1500))
            objChannel.PathReliability = objChannel.PathQuality
            Return
        End If

        'See if we have an index for the grid square / frequency pair

        If dicPathIndices.ContainsKey(objChannel.GridSquare + "." + objChannel.Frequency.ToString) = False Then Return

        'Yes. Get the 24 values and see if correct

        Dim objIndexList As String() = dicPathIndices(objChannel.GridSquare + "." + objChannel.Frequency.ToString).Split("|"c)

        ' One field per hour is expected, and any other count leaves both values at 0.
        If objIndexList.Count <> 24 Then Return

        ' NearestHour chooses which of the 24 fields applies. A field without exactly two
        ' ";"-separated parts leaves both values at 0.
        Dim objIndices As String() = objIndexList(NearestHour()).Split(";"c)

        If objIndices.Length <> 2 Then Return

        objChannel.PathQuality = CInt(objIndices(0))
        objChannel.PathReliability = CInt(objIndices(1))

    End Sub

End Module

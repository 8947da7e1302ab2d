' Shows a map of stations built by Globals.MakeSOLRITRADictionary, colours each marker by its best
' path quality, and lets the user pick a station and one of its HF channels. Load restores the
' saved zoom and centre, creates the marker overlay and starts tmrTick; that tick fills the
' callsign combo and draws every marker. Marker clicks and combo changes all go through
' UpdateSelectedMarkerMethod, which redraws the old and new selections; tmrMarker later redraws
' the selection as a small marker. A double-click or the Select button sets objSelectedChannel and
' closes the form, and the caller reads the result with GetSelectedChannel. Closing saves the form
' position, zoom and centre for the next Load. Option Compare Text makes every = string test here
' ignore case, including callsign and Tag matches.
Option Compare Text

Imports System.Text

Public Class RMSGMap

    ''' <summary>
    ''' Created in Load before the first marker update; it holds every station marker plus our own
    ''' marker, and RemoveSOLRITRAMarker searches it by Tag.
    ''' </summary>
    Dim markers As GMap.NET.WindowsForms.GMapOverlay = Nothing

    ''' <summary>
    ''' Set once in Load and used as the origin for every range and bearing shown or stored by this
    ''' form.
    ''' </summary>
    Dim objOurPosition As Globals.LatitudeLongitude

    ''' <summary>
    ''' These delegates are called through Me.Invoke, which runs them on the form's thread.
    ''' </summary>
    Dim UpdateMarkersDelegate As UpdateMarkers
    Dim UpdateSelectedMarkerDelegate As UpdateSelectedMarker
    Dim SelectSOLRITRADelegate As SelectSOLRITRA

    Dim OurMarker As GMap.NET.WindowsForms.GMapMarker = Nothing

    Dim blnHybrid As Boolean ' shows hybrid map

    Dim dicPathIndices As New Dictionary(Of String, String)

    ''' <summary>
    ''' If this callsign is a key of dicSOLRITRA, UpdateMarkersMethod selects it and fills the info
    ''' fields when the markers are first built.
    ''' </summary>
    Dim strInitialSOLRITRA As String = "" ' initially selected callsign

    ''' <summary>
    ''' Current selection. MakeSOLRITRAMarker compares each station against it to choose the
    ''' highlighted style, so it must be assigned before the selected marker is rebuilt.
    ''' </summary>
    Dim objSelectedSOLRITRA As Globals.RMSentry = Nothing
    ''' <summary>
    ''' Result read by the caller after the form closes; stays Nothing unless a double-click or the
    ''' Select button found a channel.
    ''' </summary>
    Dim objSelectedChannel As Globals.HFChannel = Nothing

    ''' <summary>
    ''' Built once, on the first UpdateMarkersMethod call; it stays Nothing until tmrTick has fired.
    ''' </summary>
    Dim dicSOLRITRA As SortedDictionary(Of String, Globals.RMSentry) = Nothing

    Dim lstModes As New List(Of Integer)

    ''' <summary>
    ''' True draws the selected station as blue_dot; False draws it with its small quality-coloured
    ''' marker.
    ''' </summary>
    Dim blnHighlightSelected As Boolean = True
    ''' <summary>
    ''' Lets UpdateSelectedMarkerMethod redraw a station that is already selected; set by
    ''' tmrMarker_Tick and cleared when used.
    ''' </summary>
    Dim blnForceMarkerUpdate As Boolean = False

    ''' <summary>
    ''' Last callsign handled by the combo event, so repeat events for the same text are ignored.
    ''' </summary>
    Dim strSelectedCallsign As String = ""

    Private Delegate Sub SelectSOLRITRA(objSOLRITRA As Globals.RMSentry)
    Private Delegate Sub UpdateMarkers()
    Private Delegate Sub UpdateSelectedMarker(objSOLRITRA As Globals.RMSentry)

    Public Sub New(ByVal strTitle As String, ByVal blnHybridArg As Boolean, ByVal strModes As String, Optional ByVal strInitialRMSarg As String = "")
        ' This call is required by the designer.
        InitializeComponent()
        Me.Text = strTitle

        blnHybrid = blnHybridArg

        strInitialSOLRITRA = strInitialRMSarg

        ' strModes is a semicolon list of integers, e.g. "1;5" gives lstModes {1, 5}. Each part
        ' goes through Convert.ToInt32, so an empty or non-numeric part throws here.
        Dim arrModes As String() = strModes.Split(New Char() {";"c})
        For Each strMode As String In arrModes
            lstModes.Add(Convert.ToInt32(strMode))
        Next
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub RMSGMap_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Falls back to an 800 x 500 form when no position has been saved.
        RestoreFormPosition(Me, "SOLRITRA Map", "Form Position", 800, 500)

        Me.Cursor = Cursors.WaitCursor
        ' init our position
        objOurPosition = Globals.GetOurPosition()

        ' build delegates
        UpdateMarkersDelegate = AddressOf UpdateMarkersMethod
        UpdateSelectedMarkerDelegate = AddressOf UpdateSelectedMarkerMethod
        SelectSOLRITRADelegate = AddressOf SelectSOLRITRAMethod

        ' defines starting map provider
        map.MapProvider = Globals.GetMapProvider(Globals.strMapProvider)

        ' update cache location
        map.CacheLocation = Globals.strExecutionDirectory & "MapCache"

        ' configure internet
        If Globals.objSELSALORInterop.TestInternet("SOLRITRA map cache", False) Then
            ' test and set mode to online
            GMap.NET.GMaps.Instance.Mode = GMap.NET.AccessMode.ServerAndCache
        Else
            ' no internet
            GMap.NET.GMaps.Instance.Mode = GMap.NET.AccessMode.CacheOnly
        End If

        ' restore previous zoom
        Dim dblZoomGMap As Double = Globals.objINIFile.GetDouble(Globals.CallsignAndQualifier(), "SOLRITRA Map Zoom", 5)
        ' Zoom and centre are stored under CallsignAndQualifier and written back in FormClosing;
        ' with no stored zoom, 5 is used.
        map.Zoom = dblZoomGMap

        ' set map position - our position unless there's a stored position
        Dim dblCenterLat As Double = objOurPosition.dblLatitude
        Dim dblCenterLong As Double = objOurPosition.dblLongitude

        ' The stored value has the form "lat|lng" as written in FormClosing. With fewer than two
        ' parts, the map centres on our position.
        Dim strMapPosition As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "SOLRITRA Map Position", "")
        If strMapPosition <> "" Then
            ' we have a stored position
            Dim arrPosition As String() = strMapPosition.Split(New Char() {"|"c})
            If arrPosition.Count >= 2 Then
                Dim strLat As String = arrPosition(0)
                Dim strLong As String = arrPosition(1)
                dblCenterLat = ConvertStringToDouble(strLat, "SOLRITRAGmap latitude")
                dblCenterLong = ConvertStringToDouble(strLong, "SOLRITRAGmap longitude")
            End If
        End If

        Dim objPoint As GMap.NET.PointLatLng = New GMap.NET.PointLatLng(dblCenterLat, dblCenterLong)
        map.Position = objPoint

        ' add our mapmarker
        map.ShowCenter = False  ' don't show center marker

        ' The overlay must exist before tmrTick fires, because UpdateMarkersMethod adds markers to
        ' it without checking.
        markers = New GMap.NET.WindowsForms.GMapOverlay("markers")
        map.Overlays.Add(markers)

        ' trigger refresh of markers after map loads
        ForceMapUpdate()

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Returns Nothing unless a channel was chosen before the form closed.
    ''' </summary>
    Public Function GetSelectedChannel() As Globals.HFChannel
        Return objSelectedChannel
    End Function

    ''' <summary>
    ''' One-shot timer: it disables itself, then redraws the selected marker with
    ''' blnHighlightSelected False. blnForceMarkerUpdate is set because the callsign is unchanged,
    ''' so the redraw would otherwise be skipped.
    ''' </summary>
    Private Sub tmrMarker_Tick(sender As Object, e As EventArgs) Handles tmrMarker.Tick

        tmrMarker.Enabled = False
        If objSelectedSOLRITRA IsNot Nothing Then
            tmrMarker.Interval = 2000
            blnHighlightSelected = False
            blnForceMarkerUpdate = True
            Me.Invoke(UpdateSelectedMarkerDelegate, New Object() {objSelectedSOLRITRA})
        End If
    End Sub

    ' update markers after a delay - gives the fields a chance to populate in response to the map
    Private Sub ForceMapUpdate()
        ' Only enables tmrTick; the work runs later in tmrTick_Tick, once the form has finished
        ' loading.
        tmrTick.Enabled = True
    End Sub
    Private Sub tmrTick_Tick(sender As Object, e As EventArgs) Handles tmrTick.Tick
        ' Disabling first makes the tick one-shot, so the markers are built once.
        tmrTick.Enabled = False
        Me.Invoke(UpdateMarkersDelegate)
    End Sub

    ' update markers
    Private Sub UpdateMarkersMethod()
        If dicSOLRITRA Is Nothing Then
            dicSOLRITRA = Globals.MakeSOLRITRADictionary(lstModes, blnHybrid)
        End If

        cmbCallsign.Items.Clear()
        ' The blank first entry lets the combo show no selection.
        cmbCallsign.Items.Add("")

        ' SortedDictionary enumerates in key order, so the combo lists callsigns sorted by the
        ' dictionary's comparer.
        For Each kvp As KeyValuePair(Of String, Globals.RMSentry) In dicSOLRITRA
            cmbCallsign.Items.Add(kvp.Key)
        Next

        ' initial callsign
        If dicSOLRITRA.ContainsKey(strInitialSOLRITRA) Then
            cmbCallsign.Text = strInitialSOLRITRA
            objSelectedSOLRITRA = dicSOLRITRA(strInitialSOLRITRA)
            ShowSOLRITRAInfo(objSelectedSOLRITRA)
        Else
            cmbCallsign.Text = ""
        End If

        ' add SOLRITRA to map
        For Each kvp As KeyValuePair(Of String, Globals.RMSentry) In dicSOLRITRA
            Dim objSOLRITRA As Globals.RMSentry = kvp.Value
            If objSOLRITRA.strCallsign <> strInitialSOLRITRA Then
                ' use dictionary values to populate other fields
                Dim marker As GMap.NET.WindowsForms.GMapMarker = MakeSOLRITRAMarker(objSOLRITRA)
                markers.Markers.Add(marker)
            End If
        Next

        ' add our position
        OurMarker = MakeOurMarker()
        ' Our marker's Tag is "(our location)", which the click handlers look up in dicSOLRITRA;
        ' when it is not a key, clicks on our marker change nothing.
        markers.Markers.Add(OurMarker)

        ' display on the map
        map.Invalidate()

    End Sub

    Private Sub UpdateSelectedMarkerMethod(objNewSelected As Globals.RMSentry)

        If objNewSelected IsNot Nothing Then
            ' The body runs when nothing is selected yet, when the callsign changes, or when
            ' tmrMarker forces a redraw of the same station.
            If objSelectedSOLRITRA Is Nothing OrElse (objSelectedSOLRITRA.strCallsign <> objNewSelected.strCallsign Or blnForceMarkerUpdate) Then
                blnForceMarkerUpdate = False
                Dim objPreviousSelection As Globals.RMSentry = objSelectedSOLRITRA
                ' assign new selection and replace markers
                objSelectedSOLRITRA = objNewSelected
                Dim marker As GMap.NET.WindowsForms.GMapMarker
                ' display previous selection as non-highlighted
                If objPreviousSelection IsNot Nothing Then
                    RemoveSOLRITRAMarker(objPreviousSelection)
                    marker = MakeSOLRITRAMarker(objPreviousSelection)
                    markers.Markers.Add(marker)
                End If

                ' display current selection as highlighted
                RemoveSOLRITRAMarker(objSelectedSOLRITRA)
                marker = MakeSOLRITRAMarker(objSelectedSOLRITRA)
                markers.Markers.Add(marker)

                ShowSOLRITRAInfo(objSelectedSOLRITRA)

                map.Invalidate()
            End If
        End If

    End Sub

    Private Sub RemoveSOLRITRAMarker(objSOLRITRA As Globals.RMSentry)
        ' find existing marker
        Dim markerCurrent As GMap.NET.WindowsForms.GMapMarker = Nothing
        For Each marker As GMap.NET.WindowsForms.GMapMarker In markers.Markers
            ' Markers are matched by Tag, which holds the callsign. Under Option Compare Text this
            ' test ignores case, but the dicSOLRITRA lookups elsewhere use the dictionary's own
            ' comparer. Only the first match is removed.
            If CStr(marker.Tag) = objSOLRITRA.strCallsign Then
                markerCurrent = marker
                Exit For
            End If
        Next

        ' remove old marker
        If markerCurrent IsNot Nothing Then
            ' If no marker carries the callsign, the overlay is left unchanged.
            markers.Markers.Remove(markerCurrent)
        End If
    End Sub

    Private Function MakeSOLRITRAMarker(objSOLRITRA As Globals.RMSentry) As GMap.NET.WindowsForms.GMapMarker

        Dim gmtype As GMap.NET.WindowsForms.Markers.GMarkerGoogleType
        Dim gmtypeNotSelected As GMap.NET.WindowsForms.Markers.GMarkerGoogleType

        ' Quality at or above intMinQualityGreen gives green. At or above intMinQualityYellow, but
        ' below green, gives yellow. Anything lower gives red. The big form is the normal style;
        ' the small form is used for the selected station when it is not highlighted.
        If objSOLRITRA.intBestPathQuality >= Globals.intMinQualityGreen Then
            gmtype = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.green_big_go
            gmtypeNotSelected = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.green_small
        ElseIf objSOLRITRA.intBestPathQuality >= Globals.intMinQualityYellow Then
            gmtype = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.yellow_big_pause
            gmtypeNotSelected = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.yellow_small
        Else
            gmtype = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_big_stop
            gmtypeNotSelected = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small
        End If

        ' Only the station matching objSelectedSOLRITRA overrides the quality style.
        If objSelectedSOLRITRA IsNot Nothing AndAlso objSOLRITRA.strCallsign = objSelectedSOLRITRA.strCallsign Then
            If blnHighlightSelected Then
                gmtype = GMap.NET.WindowsForms.Markers.GMarkerGoogleType.blue_dot
            Else
                gmtype = gmtypeNotSelected
            End If
        End If

        Dim marker As GMap.NET.WindowsForms.GMapMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(New GMap.NET.PointLatLng(objSOLRITRA.objPosition.dblLatitude, objSOLRITRA.objPosition.dblLongitude), gmtype)
        ' The callsign in Tag is the only link from a marker back to its station, used by
        ' RemoveSOLRITRAMarker and both click handlers.
        marker.Tag = objSOLRITRA.strCallsign
        marker.ToolTipText = MakeSOLRITRAMarkerDescription(objSOLRITRA)
        marker.ToolTip.Fill = Brushes.Black
        marker.ToolTip.Foreground = Brushes.White
        marker.ToolTip.Stroke = Pens.Black
        marker.ToolTip.TextPadding = New Size(8, 8)
        Return marker
    End Function

    Private Function MakeSOLRITRAMarkerDescription(objSOLRITRA As Globals.RMSentry) As String

        Dim sb As StringBuilder = New StringBuilder()
        ' The tooltip text starts with an empty line.
        sb.AppendLine()
        sb.AppendLine(objSOLRITRA.strCallsign)
        sb.AppendLine(Globals.FormatDecimalLatitude(objSOLRITRA.objPosition.dblLatitude) & "   " & Globals.FormatDecimalLongitude(objSOLRITRA.objPosition.dblLongitude))

        ' get range and bearing from our position
        Dim objRB As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objSOLRITRA.objPosition)
        ' intRange from RangeAndBearing is used as km; in miles mode it is replaced by
        ' ConvertToMiles of dblRange.
        Dim intRange As Integer = objRB.intRange
        Dim strDistance As String
        If Globals.blnDistanceMiles Then
            intRange = Globals.ConvertToMiles(objRB.dblRange)
            strDistance = intRange.ToString & " mi"
        Else
            strDistance = intRange.ToString & " km"
        End If

        sb.AppendLine("Range: " & strDistance)
        ' The "000" format pads the bearing to three digits, e.g. 7 becomes "007".
        sb.AppendLine("Bearing: " & objRB.intBearing.ToString("000"))

        ' The line is left out when the station has no channel list.
        Dim objChannel As Globals.HFChannel = BestChannel(objSOLRITRA)
        If objChannel IsNot Nothing Then
            sb.AppendLine("Best freq: " & FormatFrequency(objChannel.Frequency))
        End If

        sb.AppendLine("Mode: " & objSOLRITRA.strBestMode)
        sb.AppendLine("Path quality: " & objSOLRITRA.intBestPathQuality.ToString())

        Return sb.ToString()

    End Function

    Private Function MakeOurMarker() As GMap.NET.WindowsForms.GMapMarker

        ' Our marker uses the arrow type, so it differs from every station marker, and its Tag
        ' never matches a station built from dicSOLRITRA.
        Dim ourmarker As GMap.NET.WindowsForms.GMapMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(New GMap.NET.PointLatLng(objOurPosition.dblLatitude, objOurPosition.dblLongitude), GMap.NET.WindowsForms.Markers.GMarkerGoogleType.arrow)
        ourmarker.Tag = "(our location)"
        ourmarker.ToolTipText = MakeOurMarkerDescription()
        ourmarker.ToolTip.Fill = Brushes.Black
        ourmarker.ToolTip.Foreground = Brushes.White
        ourmarker.ToolTip.Stroke = Pens.Black
        ourmarker.ToolTip.TextPadding = New Size(8, 0)

        Return ourmarker
    End Function

    Private Function MakeOurMarkerDescription() As String

        Dim sb As StringBuilder = New StringBuilder()
        ' Blank lines before and after pad the tooltip text.
        sb.AppendLine()
        sb.AppendLine(Globals.strMyCallsign)
        sb.AppendLine(Globals.FormatDecimalLatitude(objOurPosition.dblLatitude) & "   " & Globals.FormatDecimalLongitude(objOurPosition.dblLongitude))
        sb.AppendLine()

        Return sb.ToString()

    End Function

    Private Sub ShowSOLRITRAInfo(objSOLRITRA As Globals.RMSentry)
        ' Also sets the selection, so UpdateMarkersMethod can select the initial station without
        ' calling UpdateSelectedMarkerMethod.
        objSelectedSOLRITRA = objSOLRITRA
        cmbChannels.Items.Clear()
        ' The button stays disabled unless channels are loaded below.
        btnSelectChannel.Enabled = False
        If objSOLRITRA IsNot Nothing Then
            cmbCallsign.Text = objSOLRITRA.strCallsign

            ' get current range and bearing from our position
            Dim objRB As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objSOLRITRA.objPosition)
            Dim intRange As Integer = objRB.intRange

            If Globals.blnDistanceMiles Then
                intRange = Globals.ConvertToMiles(objRB.dblRange)
                lblRangeUnits.Text = "miles"
            Else
                lblRangeUnits.Text = "km"
            End If

            txtRange.Text = intRange.ToString()
            txtBearing.Text = objRB.intBearing.ToString("000")

            If objSOLRITRA.lstChannel IsNot Nothing And cmbChannels.Items.Count = 0 Then
                ' load in channels
                For Each objChannel As Globals.HFChannel In objSOLRITRA.lstChannel
                    Dim strChannel As String = FormatChannel(objChannel)
                    cmbChannels.Items.Add(strChannel)
                Next

                ' Shows the first channel. BestChannel also returns index 0, so the default combo
                ' entry matches the channel a double-click would pick.
                cmbChannels.Text = cmbChannels.Items.Item(0).ToString()
                btnSelectChannel.Enabled = True
            End If
        Else
            ' blank the fields
            cmbCallsign.Text = ""
            ' Reached only when objSOLRITRA is Nothing.
            txtRange.Text = ""
            txtBearing.Text = ""
            lblRangeUnits.Text = ""
        End If

    End Sub

    ' is current time within hours of operation?
    Private Function CheckChannelHours(strHours As String) As Boolean
        If strHours = "00-23" Then Return True
        Dim utcNow As Integer = DateTime.UtcNow.Hour
        Dim intStart As Integer = 0
        Dim intEnd As Integer = 23

        ' parse hours
        Try
            Dim arrTime As String() = strHours.Split(New Char() {"-"c})
            If arrTime.Length = 2 Then
                intStart = Convert.ToInt32(arrTime(0))
                intEnd = Convert.ToInt32(arrTime(1))
            End If
        Catch ex As Exception

        End Try

        Dim blnWithinTimes As Boolean = False
        If intStart = 0 And intEnd = 23 Then
            blnWithinTimes = True

        ElseIf intStart > intEnd Then
            If intStart <= utcNow Or intEnd + 1 > utcNow Then
                blnWithinTimes = True
            End If
        Else
            If intStart <= utcNow And intEnd + 1 > utcNow Then
                blnWithinTimes = True
            End If
        End If

        Return blnWithinTimes

    End Function

    Private Function FormatChannel(objChannel As Globals.HFChannel) As String
        ' FindChannel matches the combo text against this exact string, so both must use this
        ' function.
        Return FormatFrequency(objChannel.Frequency) & " " & objChannel.Mode.Replace(" ", "") & " (" & objChannel.PathQuality.ToString & ")"
    End Function

    Private Function FormatFrequency(intFrequency As Integer) As String
        ' Divides by 1000 with three decimals and pads to nine characters, e.g. 7102500 gives
        ' "7102.500", padded to " 7102.500".
        Return Format(Convert.ToDouble(intFrequency) / 1000, "0.000").PadLeft(9)
    End Function

    ' mouse click - perhaps select a particular SOLRITRA
    Private Sub map_OnMarkerClick(item As GMap.NET.WindowsForms.GMapMarker, e As System.Windows.Forms.MouseEventArgs) Handles map.OnMarkerClick

        ' see if marker has an SOLRITRA object
        Dim strCallsign As String = CStr(item.Tag)
        ' Tags that are not keys, such as our own marker's, are ignored. The selection is
        ' highlighted now, and tmrMarker redraws it un-highlighted one second later.
        If dicSOLRITRA.ContainsKey(strCallsign) Then
            blnHighlightSelected = True
            tmrMarker.Interval = 1000
            tmrMarker.Enabled = True
            Me.Invoke(UpdateSelectedMarkerDelegate, New Object() {dicSOLRITRA(strCallsign)})
        End If

    End Sub
    ' double click - assign selected SOLRITRA and then exit the form
    Private Sub map_OnMarkerDoubleClick(item As GMap.NET.WindowsForms.GMapMarker, e As System.Windows.Forms.MouseEventArgs) Handles map.OnMarkerDoubleClick

        Dim strCallsign As String = CStr(item.Tag)

        ' Unknown tags are ignored; a known station goes to SelectSOLRITRAMethod, which may close
        ' the form.
        If dicSOLRITRA.ContainsKey(strCallsign) Then
            Me.Invoke(SelectSOLRITRADelegate, New Object() {dicSOLRITRA(strCallsign)})
        End If

    End Sub

    Private Sub SelectSOLRITRAMethod(objSOLRITRA As Globals.RMSentry)
        ' user double clicked on an SOLRITRA
        If objSOLRITRA IsNot Nothing Then
            objSelectedSOLRITRA = objSOLRITRA
            ' The form closes only if the station has a channel list; otherwise it stays open with
            ' this station selected.
            objSelectedChannel = BestChannel(objSelectedSOLRITRA)
            If objSelectedChannel IsNot Nothing Then
                Dim objRB As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objSOLRITRA.objPosition)
                ' Stores intRange as returned by RangeAndBearing, without the ConvertToMiles step
                ' used in the displays.
                objSelectedChannel.Range = objRB.intRange
                objSelectedChannel.Bearing = objRB.intBearing
                Me.Close()
            End If
        End If
    End Sub


    ' user selected a channel
    Private Sub btnSelectChannel_Click(sender As Object, e As EventArgs) Handles btnSelectChannel.Click
        ' Cleared first, so if no station or no matching channel is found, the form closes and the
        ' caller gets Nothing.
        objSelectedChannel = Nothing
        If objSelectedSOLRITRA IsNot Nothing Then
            objSelectedChannel = FindChannel(objSelectedSOLRITRA)
            If objSelectedChannel IsNot Nothing Then
                Dim objRB As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objSelectedSOLRITRA.objPosition)
                objSelectedChannel.Range = objRB.intRange
                objSelectedChannel.Bearing = objRB.intBearing
            End If
        End If

        Me.Close()
    End Sub

    ' get best channel
    Private Function BestChannel(objSOLRITRA As Globals.RMSentry) As Globals.HFChannel
        ' Index 0 is taken as the best channel, so the order of lstChannel decides the choice.
        If objSOLRITRA.lstChannel Is Nothing Then Return Nothing
        Return objSOLRITRA.lstChannel(0)
    End Function

    ' find channel matching select channel
    Private Function FindChannel(objSOLRITRA As Globals.RMSentry) As Globals.HFChannel

        ' Matches the channel by its formatted text. If two channels format the same, the first
        ' wins; text that matches none returns Nothing.
        If objSOLRITRA.lstChannel Is Nothing Then Return Nothing
        For Each objChannel As Globals.HFChannel In objSOLRITRA.lstChannel
            Dim strChannel As String = FormatChannel(objChannel)
            If cmbChannels.Text = strChannel Then
                Return objChannel
            End If
        Next

        Return Nothing
    End Function

    Private Sub RMSGMap_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Both timers are stopped before the state is saved, so no tick fires while the form
        ' closes.
        tmrTick.Enabled = False
        tmrMarker.Enabled = False

        ' save form position
        SaveFormPosition(Me, "SOLRITRA Map", "Form Position")

        ' save zoom
        objINIFile.WriteDouble(CallsignAndQualifier(), "SOLRITRA Map Zoom", map.Zoom)

        ' save position
        Dim strMapPosition As String = map.Position.Lat & "|" & map.Position.Lng
        ' Saved as "lat|lng", the form that Load splits on "|".
        objINIFile.WriteString(CallsignAndQualifier, "SOLRITRA Map Position", strMapPosition)

    End Sub

    Private Sub btnZoomIn_Click(sender As Object, e As EventArgs) Handles btnZoomIn.Click
        ' Each click changes the zoom by one level.
        map.Zoom = map.Zoom + 1
    End Sub

    Private Sub btnZoomOut_Click(sender As Object, e As EventArgs) Handles btnZoomOut.Click
        map.Zoom = map.Zoom - 1
    End Sub

    Private Sub cmbCallsign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallsign.SelectedIndexChanged
        ' new callsign selected
        Dim strCallsign As String = cmbCallsign.Text.Trim()

        ' ShowSOLRITRAInfo writes cmbCallsign.Text. This same-callsign check keeps that from re-running
        ' the selection.
        If strCallsign = strSelectedCallsign Then Exit Sub
        strSelectedCallsign = strCallsign

        ' A blank or unknown callsign changes only strSelectedCallsign.
        If dicSOLRITRA.ContainsKey(strCallsign) Then
            blnHighlightSelected = True
            ' A timer already running, such as the 1000 ms one from a marker click, keeps its
            ' interval; otherwise the highlight lasts 8000 ms.
            If Not tmrMarker.Enabled Then
                tmrMarker.Interval = 8000
                tmrMarker.Enabled = True
            End If
            Me.Invoke(UpdateSelectedMarkerDelegate, New Object() {dicSOLRITRA(strCallsign)})
        End If
    End Sub
End Class

Option Compare Text

#Region "Imports statements"

Imports System.Drawing
Imports System.Windows.Forms

#End Region '"Imports statements"

''' <summary>
''' Shows the station map, lets the user pick a station and one of its channels, and keeps that
''' channel for GetSelectedChannel to return after the form closes. The stations are loaded by
''' Timer1 after Load returns; until then blnInitialized is False, so clicks and painting are
''' ignored.
''' </summary>
Public Class SOLRITRAMap

#Region "Constants and variables"
    Private MapName As String
    ''' <summary>
    ''' Full-size copy of the map file, used as the source for every zoom level so that repeated
    ''' zooms never rescale an already rescaled bitmap; the zoomed copy shown in pbMapImage is a
    ''' separate bitmap.
    ''' </summary>
    Private MapImage As Bitmap
    ''' <summary>
    ''' Scale of the displayed image relative to MapImage, kept between 0.4 and 3.5 by ZoomImage and
    ''' saved to the INI file on close.
    ''' </summary>
    Private ZoomFactor As Double = 1.0
    ''' <summary>
    ''' With latitude 0, LatitudeToY gives ZoomFactor * 873, so this is the pixel row of latitude 0
    ''' on the unzoomed image.
    ''' </summary>
    Private MapPixelLatitude0 As Double = 873
    ''' <summary>
    ''' With longitude 0, LongitudeToX gives ZoomFactor * 1029, so this is the pixel column of
    ''' longitude 0 on the unzoomed image.
    ''' </summary>
    Private MapPixelLongitude0 As Double = 1029
    ''' <summary>
    ''' Pixels per unit of Mercator y (asinh(tan(latitude))) on the unzoomed image.
    ''' </summary>
    Private MapScaleLatitude As Double = 325.016491
    ''' <summary>
    ''' Pixels per degree of longitude on the unzoomed image; for example, -180 maps to about 5.7
    ''' and +180 to about 2052.
    ''' </summary>
    Private MapScaleLongitude As Double = 5.684848

    Private intOurMarkerSize As Integer = 6
    Private intMarkerSize As Integer = 6
    Private intSelectedMarkerSize As Integer = 10

    ''' <summary>
    ''' Last pointer position over the map in image pixels; MouseDown uses these values rather than
    ''' its own event arguments.
    ''' </summary>
    Private intMouseX As Integer = 0
    Private intMouseY As Integer = 0
    ''' <summary>
    ''' Guards pbMapImage_Paint against being re-entered while it is drawing.
    ''' </summary>
    Private blnPaintBusy As Boolean = False
    ''' <summary>
    ''' Stations keyed by callsign. It stays Nothing until the first Timer1 tick builds it, which is
    ''' why the handlers that use it are gated by blnInitialized.
    ''' </summary>
    Private dicSOLRITRA As SortedDictionary(Of String, RMSentry) = Nothing
    Private lstModes As New List(Of Integer)
    Private objOurPosition As LatitudeLongitude
    Private blnInitialized As Boolean = False
    Private blnHybrid As Boolean
    ''' <summary>
    ''' Not read or written by any code here.
    ''' </summary>
    Private dicPathIndices As New Dictionary(Of String, String)
    Private strInitialSOLRITRA As String = ""
    ''' <summary>
    ''' Station whose details and channels are currently shown; btnSelectChannel_Click searches its
    ''' channel list.
    ''' </summary>
    Private objSelectedSOLRITRA As RMSentry = Nothing
    Private objSelectedChannel As HFChannel = Nothing

#End Region 'Constants and variables

#Region "Initialization"

    ''' <summary>
    ''' strModes is a ';'-separated list of integers. For example, "1;3" gives lstModes = {1, 3}. An
    ''' empty or non-numeric part makes Convert.ToInt32 throw, so the form cannot be built.
    ''' </summary>
    Public Sub New(ByVal strTitle As String, _
                   ByVal blnHybridArg As Boolean, _
                   ByVal strModes As String, _
                   Optional ByVal strInitialRMSarg As String = "")
        '
        ' This call is required by the designer.
        '
        InitializeComponent()
        '
        ' Add any initialization after the InitializeComponent() call.
        '
        Me.Text = strTitle
        blnHybrid = blnHybridArg
        strInitialSOLRITRA = strInitialRMSarg
        Dim strModeList() As String = strModes.Split(";"c)
        For Each strMode As String In strModeList
            lstModes.Add(Convert.ToInt32(strMode))
        Next strMode
    End Sub

    Private Sub SOLRITRAMap_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The saved zoom is read before the image exists; ZoomImage(1.0) below then applies it,
        ' clamped, to the loaded map.
        RestoreFormPosition(Me, "SOLRITRA Map", "Form Position")

        ZoomFactor = objINIFile.GetDouble("SOLRITRA Map", "ZoomFactor", 1.0)
        pnlMap.AutoScroll = True
        Dim p As LatitudeLongitude = GetOurPosition()

        MapName = strExecutionDirectory & "WorldMap.jpg"

        pbMapImage.SizeMode = PictureBoxSizeMode.AutoSize
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        Try
            ' The file image is copied into a new Bitmap and released at the end of the Using
            ' block, so the map file is not held open while the form is shown.
            Using objImageFromFile As Drawing.Image = Drawing.Image.FromFile(MapName, True)
                MapImage = New Bitmap(objImageFromFile)
            End Using
        Catch ex As Exception
            Exceptions("Unable to load map image: " & MapName, True)
            MessageBox.Show("Unable to load map image file: " & MapName)
            ' On a load failure Timer1 is never enabled, so stations are never loaded and the map
            ' stays inert.
            Exit Sub
        End Try
        ' A change factor of 1.0 keeps ZoomFactor, apart from the clamp, and only builds the first
        ' displayed bitmap at that zoom.
        ZoomImage(1.0)
        objOurPosition = GetOurPosition()
        p = objOurPosition
        SetCenter(p)
        ' Timer1 defers building the station list to the first tick, which runs after Load has
        ' returned.
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Persists zoom, the lat/long at the view centre and the window position. It then stops the
    ''' timer and frees the bitmaps this form created.
    ''' </summary>
    Private Sub SOLRITRAMap_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        objINIFile.WriteDouble("SOLRITRA Map", "ZoomFactor", ZoomFactor)

        Dim p As LatitudeLongitude = GetCenter()
        objINIFile.WriteDouble("SOLRITRA Map", "Center Latitude", p.dblLatitude)
        objINIFile.WriteDouble("SOLRITRA Map", "Center Longitude", p.dblLongitude)

        SaveFormPosition(Me, "SOLRITRA Map")

        Timer1.Enabled = False

        DisposeMapImages()

    End Sub

    ''' <summary>
    ''' Swaps in a new displayed bitmap and disposes the old one, except when the old one is
    ''' MapImage or the same object as the new one, because those are still in use.
    ''' </summary>
    Private Sub SetDisplayedMapImage(ByVal objNewImage As Bitmap)

        Dim objOldImage As Drawing.Image = pbMapImage.Image
        pbMapImage.Image = objNewImage
        If objOldImage IsNot Nothing _
            AndAlso Not Object.ReferenceEquals(objOldImage, MapImage) _
            AndAlso Not Object.ReferenceEquals(objOldImage, objNewImage) Then

            DisposeSilently(objOldImage)
        End If

    End Sub

    ''' <summary>
    ''' Detaches the displayed bitmap before disposing it so the PictureBox never paints a disposed
    ''' image. MapImage is disposed separately and cleared.
    ''' </summary>
    Private Sub DisposeMapImages()

        Dim oldImage As Drawing.Image = pbMapImage.Image
        pbMapImage.Image = Nothing
        If oldImage IsNot Nothing _
            AndAlso Not Object.ReferenceEquals(oldImage, MapImage) Then

            DisposeSilently(oldImage)
        End If

        If MapImage IsNot Nothing Then
            DisposeSilently(MapImage)
            MapImage = Nothing
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Disabled first so the tick acts only once.
        Timer1.Enabled = False
        If dicSOLRITRA Is Nothing Then

            dicSOLRITRA = MakeSOLRITRADictionary(lstModes, blnHybrid)
        End If

        cmbCallsign.Items.Clear()
        ' The blank first entry lets the user choose no station; ShowSOLRITRAInfo then clears the
        ' details.
        cmbCallsign.Items.Add("")
        For Each pair As KeyValuePair(Of String, RMSentry) In dicSOLRITRA

            cmbCallsign.Items.Add(pair.Key)
        Next pair

        ' Set before ShowSOLRITRAInfo and Invalidate so that the paint they trigger draws the station
        ' markers.
        blnInitialized = True
        ' The default strInitialSOLRITRA of "" only matches if a station key is empty; otherwise
        ' nothing is preselected.
        If dicSOLRITRA.ContainsKey(strInitialSOLRITRA) Then

            cmbCallsign.Text = strInitialSOLRITRA
            Dim objSOLRITRA As RMSentry = dicSOLRITRA(strInitialSOLRITRA)
            ShowSOLRITRAInfo(objSOLRITRA)
        Else

            cmbCallsign.Text = ""
        End If

        pbMapImage.Invalidate()

    End Sub

    ''' <summary>
    ''' Returns Nothing unless Select was clicked and the channel text matched one of the selected
    ''' station's channels.
    ''' </summary>
    Public Function GetSelectedChannel() As HFChannel

        Return objSelectedChannel

    End Function
#End Region 'Initialization

#Region "Manage screen position and centering"

    ''' <summary>
    ''' Converts the pixel at the middle of the visible panel area (scroll offset plus half the
    ''' panel size) to lat/long. ZoomImage uses it to keep the same point centred across a zoom.
    ''' </summary>
    Private Function GetCenter() As LatitudeLongitude

        Dim p As New LatitudeLongitude(True)

        ' *** Center of screen in pixels
        '
        Dim intXCenter As Integer = pnlMap.HorizontalScroll.Value + (pnlMap.Width / 2)
        Dim intYCenter As Integer = pnlMap.VerticalScroll.Value + (pnlMap.Height / 2)

        ' *** Center of screen in lat/long
        '
        p.dblLatitude = YtoLatitude(intYCenter)
        p.dblLongitude = XtoLongitude(intXCenter)

        Return p

    End Function

    ''' <summary>
    ''' Scrolls so the given point sits in the middle of the panel. Offsets are clamped to 0 and to
    ''' the scroll maximum, so points near the map edge end up off-centre instead of scrolling past
    ''' the image.
    ''' </summary>
    Private Sub SetCenter(ByVal objLoc As LatitudeLongitude)

        Dim intXCenter As Integer = Math.Max(0, LongitudeToX(objLoc.dblLongitude) - (pnlMap.Width \ 2))
        Dim intYCenter As Integer = Math.Max(0, LatitudeToY(objLoc.dblLatitude) - (pnlMap.Height \ 2))

        Dim intHSV As Integer = Math.Min(pnlMap.HorizontalScroll.Maximum, intXCenter)
        pnlMap.HorizontalScroll.Value = intHSV
        pnlMap.HorizontalScroll.Value = intHSV

        Dim intVSV As Integer = Math.Min(pnlMap.VerticalScroll.Maximum, intYCenter)
        pnlMap.VerticalScroll.Value = intVSV
        pnlMap.VerticalScroll.Value = intVSV

    End Sub


    Private Sub DrawMap()

        Me.Cursor = Cursors.WaitCursor
        Me.Cursor = Cursors.Default
        pbMapImage.Invalidate()

    End Sub

#End Region 'Manage screen position and centering

#Region "Manage SOLRITRA markers"

    Private Sub pbMapImage_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbMapImage.MouseMove

        intMouseX = e.X
        intMouseY = e.Y

    End Sub

    ''' <summary>
    ''' Selects the nearest station within the FindClosestSOLRITRA threshold, or clears the selection
    ''' when the click is in empty map.
    ''' </summary>
    Private Sub pbMapImage_MouseDown(sender As Object, e As MouseEventArgs) Handles pbMapImage.MouseDown

        If blnInitialized Then
            Dim objSOLRITRA As RMSentry = FindClosestSOLRITRA(intMouseX, intMouseY)
            ShowSOLRITRAInfo(objSOLRITRA)
            pbMapImage.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Fills the toolbar from a station, or blanks it for Nothing. The channel list is always
    ''' cleared and Select disabled first, so a station with no channel list cannot leave a stale
    ''' channel selectable.
    ''' </summary>
    Private Sub ShowSOLRITRAInfo(ByVal objSOLRITRA As RMSentry)

        objSelectedSOLRITRA = objSOLRITRA
        cmbChannels.Items.Clear()
        btnSelectChannel.Enabled = False
        If objSOLRITRA IsNot Nothing Then
            cmbCallsign.Text = objSOLRITRA.strCallsign
            Dim objBearingRange As RangeBearing = RangeAndBearing(objOurPosition, objSOLRITRA.objPosition)
            Dim intRange As Integer = objBearingRange.intRange
            ' In miles mode the range is converted from the unrounded dblRange, not from the
            ' already rounded intRange.
            If blnDistanceMiles Then
                intRange = ConvertToMiles(objBearingRange.dblRange)
                lblRangeUnits.Text = "miles"
            Else
                lblRangeUnits.Text = "km"
            End If
            txtRange.Text = intRange.ToString
            ' The "000" format pads the bearing to three digits; for example, 7 shows as "007".
            txtBearing.Text = objBearingRange.intBearing.ToString("000")
            If Not objSOLRITRA.lstChannel Is Nothing And cmbChannels.Items.Count = 0 Then

                For Each objChannel As HFChannel In objSOLRITRA.lstChannel
                    Dim strDisplay As String = FormatChannel(objChannel)
                    cmbChannels.Items.Add(strDisplay)
                Next objChannel
                ' The first channel is preselected and Select enabled, so clicking Select at once
                ' returns that channel.
                If cmbChannels.Items.Count > 0 Then
                    cmbChannels.Text = cmbChannels.Items(0).ToString
                    btnSelectChannel.Enabled = True
                End If
            End If
        Else
            cmbCallsign.Text = ""
            txtRange.Text = ""
            txtBearing.Text = ""
            lblRangeUnits.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Compares in plain degrees, not screen pixels. The click is converted to lat/long and a
    ''' station counts only if dLat² + dLong² is below 2. For example, a station 1° north and 1°
    ''' east of the click gives exactly 2 and is not chosen. Among those below the limit the
    ''' smallest wins; Nothing is returned if none qualifies.
    ''' </summary>
    Private Function FindClosestSOLRITRA(ByVal X As Integer, ByVal Y As Integer) As RMSentry

        Dim dblMaxDistanceSq As Double = 2
        Dim p As New LatitudeLongitude(True)
        p.dblLatitude = YtoLatitude(Y)
        p.dblLongitude = XtoLongitude(X)
        Dim objClosestSOLRITRA As RMSentry = Nothing
        ' Starts at 10^20 so the first qualifying station always replaces it.
        Dim dblMinDistanceSq As Double = 10 ^ 20
        For Each pair As KeyValuePair(Of String, RMSentry) In dicSOLRITRA

            Dim objSOLRITRA As RMSentry = pair.Value
            Dim dblDeltaLat As Double = p.dblLatitude - objSOLRITRA.objPosition.dblLatitude
            Dim dblDeltaLong As Double = p.dblLongitude - objSOLRITRA.objPosition.dblLongitude
            Dim dblDistanceSq As Double = dblDeltaLong * dblDeltaLong + dblDeltaLat * dblDeltaLat
            If dblDistanceSq < dblMaxDistanceSq AndAlso (objClosestSOLRITRA Is Nothing Or dblDistanceSq < dblMinDistanceSq) Then

                dblMinDistanceSq = dblDistanceSq
                objClosestSOLRITRA = objSOLRITRA
            End If
        Next pair

        Return objClosestSOLRITRA

    End Function

    ''' <summary>
    ''' Interprets the Hours string to set a flag indicating 
    ''' the currentness of the channel
    ''' </summary>
    ''' <returns>
    ''' boolean - true for current and false if not
    ''' </returns>
    ''' <remarks>
    ''' Hours is UTC-based and a "-" separated pair of values.
    ''' The first value is the start hour and the second "until" 
    ''' hour. 00-23 are current 24 hours. The current UTC 
    ''' hour is looked for in the hours range to determine 
    ''' whether or not this is a current channel.
    ''' </remarks>
    Private Function CheckChannelHours(strHours As String) As Boolean

        Dim blnReturn As Boolean
        ' "00-23" is matched exactly; other spellings of all-day go through the parsing below.
        If strHours = "00-23" Then

            blnReturn = True
        Else

            Dim dtmUTC As DateTime = System.DateTime.UtcNow
            Dim intCurrentHour As Integer = dtmUTC.Hour
            Dim intStartHour As Integer = 0
            Dim intUntilHour As Integer = 23

            ' If the string does not split into exactly two parts, or a part is not numeric, the
            ' defaults 0 and 23 remain for whatever was not parsed. A fully unparsable string
            ' therefore counts as current.
            Try

                Dim lstParts As String() = strHours.Split("-"c)
                If lstParts.Length = 2 Then

                    intStartHour = Convert.ToInt32(lstParts(0))
                    intUntilHour = Convert.ToInt32(lstParts(1))
                End If
            Catch exError As Exception
            End Try
            Dim blnCurrent As Boolean = False

            If intStartHour = 0 And intUntilHour = 23 Then

                blnCurrent = True
            ElseIf intStartHour > intUntilHour Then

                If intStartHour <= intCurrentHour Or intUntilHour + 1 > intCurrentHour Then

                    blnCurrent = True
                End If
            Else

                ' Both ends are inclusive. For example, "08-16" is current for UTC hours 8 through
                ' 16, since the test is start <= hour < until + 1.
                If intStartHour <= intCurrentHour And (intUntilHour + 1) > intCurrentHour Then

                    blnCurrent = True
                End If
            End If
            blnReturn = blnCurrent
        End If
        Return blnReturn

    End Function

    ''' <summary>
    ''' Markers are never drawn onto the stored zoomed bitmap. Each paint copies it, draws all
    ''' station markers, then the gold selection ring, then our own marker on top, and blits the
    ''' copy at 0,0. A zoom therefore starts from a clean image.
    ''' </summary>
    Private Sub pbMapImage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbMapImage.Paint

        If blnInitialized AndAlso Not blnPaintBusy Then
            '
            ' This stops reentrancy problems when the Paint event causes a recursive Paint event to be fired.
            '
            blnPaintBusy = True
            Try
                ' *** We draw on the buffered image then put the image on the screen
                '
                Using objImage As New Bitmap(pbMapImage.Image)
                    Using g As Graphics = Graphics.FromImage(objImage)

                        For Each pair As KeyValuePair(Of String, RMSentry) In dicSOLRITRA

                            Dim objSOLRITRA As RMSentry = pair.Value
                            DrawSOLRITRA(g, objSOLRITRA)
                        Next pair
                        MarkSelectedSOLRITRA(g)

                        DrawOurMarker(g)
                    End Using
                    e.Graphics.DrawImage(objImage, 0, 0)
                End Using
            Finally
                blnPaintBusy = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Draws a green-yellow ring of intOurMarkerSize pixels, with a red dot of a quarter that size
    ''' (6 \ 4 = 1 pixel) at our own position. Coordinates are clamped so the marker stays on the
    ''' image.
    ''' </summary>
    Private Sub DrawOurMarker(ByVal g As Graphics)

        Dim X As Integer = LongitudeToX(objOurPosition.dblLongitude)
        Dim Y As Integer = LatitudeToY(objOurPosition.dblLatitude)
        Dim intLeft As Integer = Math.Max(0, (X - (intOurMarkerSize \ 2)))
        Dim intTop As Integer = Math.Max(0, (Y - (intOurMarkerSize \ 2)))
        Using p As New Pen(Color.GreenYellow, 2)
            g.DrawEllipse(p, intLeft, intTop, intOurMarkerSize, intOurMarkerSize)
        End Using
        Dim intMarkerSize As Integer = intOurMarkerSize \ 4
        intLeft = Math.Max(0, (X - (intMarkerSize \ 2)))
        intTop = Math.Max(0, (Y - (intMarkerSize \ 2)))
        Using p As New Pen(Color.Red, 1)
            g.DrawEllipse(p, intLeft, intTop, intMarkerSize, intMarkerSize)
        End Using

    End Sub

    ''' <summary>
    ''' Colours the ring by best path quality: green at or above intMinQualityGreen, orange at or
    ''' above intMinQualityYellow, otherwise red. A yellow centre dot a quarter of the ring size is
    ''' then drawn on top.
    ''' </summary>
    Private Sub DrawSOLRITRA(ByVal g As Graphics, _
                        ByVal objSOLRITRA As RMSentry)

        Dim X As Integer = LongitudeToX(objSOLRITRA.objPosition.dblLongitude)
        Dim Y As Integer = LatitudeToY(objSOLRITRA.objPosition.dblLatitude)
        Dim PenColor As Color

        If objSOLRITRA.intBestPathQuality >= intMinQualityGreen Then

            PenColor = Color.FromArgb(200, 10, 200, 10)
        ElseIf objSOLRITRA.intBestPathQuality >= intMinQualityYellow Then

            PenColor = Color.Orange
        Else

            PenColor = Color.FromArgb(200, 200, 10, 10)
        End If
        If X < 0 Then X = 0
        If Y < 0 Then Y = 0
        ' Keeps the ring at least 1 pixel, although its quarter-size centre dot is then 0 pixels.
        If intMarkerSize < 1 Then intMarkerSize = 1
        Dim intLeft As Integer = Math.Max(0, (X - (intMarkerSize \ 2)))
        Dim intTop As Integer = Math.Max(0, (Y - (intMarkerSize \ 2)))
        Using p As New Pen(PenColor, 2)
            g.DrawEllipse(p, intLeft, intTop, intMarkerSize, intMarkerSize)
        End Using
        Dim intMarkerSize2 As Integer = intMarkerSize \ 4
        intLeft = Math.Max(0, (X - (intMarkerSize2 \ 2)))
        intTop = Math.Max(0, (Y - (intMarkerSize2 \ 2)))
        Using p As New Pen(Color.Yellow, 1)
            g.DrawEllipse(p, intLeft, intTop, intMarkerSize2, intMarkerSize2)
        End Using

    End Sub

    ''' <summary>
    ''' Finds the selection from the callsign combo text rather than from objSelectedSOLRITRA. Any text
    ''' equal to a station key is ringed, and the local variable hides the field of the same name.
    ''' </summary>
    Private Sub MarkSelectedSOLRITRA(ByVal g As Graphics)

        If dicSOLRITRA.ContainsKey(cmbCallsign.Text) Then

            Dim objSelectedSOLRITRA As RMSentry = dicSOLRITRA(cmbCallsign.Text)
            Dim X As Integer = LongitudeToX(objSelectedSOLRITRA.objPosition.dblLongitude)
            Dim Y As Integer = LatitudeToY(objSelectedSOLRITRA.objPosition.dblLatitude)
            Dim intLeft As Integer = Math.Max(0, (X - (intSelectedMarkerSize \ 2)))
            Dim intTop As Integer = Math.Max(0, (Y - (intSelectedMarkerSize \ 2)))
            Using p As New Pen(Color.Gold, 1)
                g.DrawEllipse(p, intLeft, intTop, intSelectedMarkerSize, intSelectedMarkerSize)
            End Using
        End If

    End Sub

#End Region 'Manage SOLRITRA markers

#Region "Zooming and Scrolling"

    ''' <summary>
    ''' Each click multiplies the zoom by 1.4, and Zoom-Out multiplies it by 0.75. Both are limited
    ''' by the clamp in ZoomImage.
    ''' </summary>
    Private Sub btnZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomIn.Click

        ZoomImage(1.4)

    End Sub

    Private Sub btnZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomOut.Click

        ZoomImage(0.75)

    End Sub

    ''' <summary>
    ''' The centre lat/long is captured before the image is resized and restored afterwards, so the
    ''' same place stays in view. The new bitmap is always scaled from MapImage. For example,
    ''' ZoomFactor 3.0 times 1.4 gives 4.2, which is clamped to 3.5.
    ''' </summary>
    Private Sub ZoomImage(ByVal ZoomChange As Double)

        Dim p As LatitudeLongitude = GetCenter()
        Dim intNewZoom As Double = ZoomFactor * ZoomChange
        If intNewZoom > 3.5 Then
            intNewZoom = 3.5
        ElseIf intNewZoom < 0.4 Then
            intNewZoom = 0.4
        End If
        Dim newImage As New Bitmap(MapImage, _
                                           Convert.ToInt32(MapImage.Width * intNewZoom), _
                                           Convert.ToInt32(MapImage.Height * intNewZoom))
        SetDisplayedMapImage(newImage)
        ' ZoomFactor must change before SetCenter, because SetCenter converts the saved lat/long
        ' with the new scale.
        ZoomFactor = intNewZoom
        SetCenter(p)
        pbMapImage.Invalidate()

    End Sub

#End Region 'Zooming and Scrolling

#Region "Coordinate math"

    Private Function LongitudeToX(ByVal Longitude As Double) As Integer

        Dim dblX As Double = ZoomFactor * (Longitude * MapScaleLongitude + MapPixelLongitude0)
        If dblX < 0 Then

            Longitude = 360.0 - Longitude
            dblX = ZoomFactor * (Longitude * MapScaleLongitude + MapPixelLongitude0)
        End If
        Return CInt(0.5 + dblX)

    End Function

    ''' <summary>
    ''' The inverse of LongitudeToX. Results outside ±180 are folded back by one turn of 360°.
    ''' </summary>
    Private Function XtoLongitude(ByVal X As Integer) As Double
        Dim dblLongitude As Double = ((X / ZoomFactor) - MapPixelLongitude0) / MapScaleLongitude
        If dblLongitude > 180 Then

            dblLongitude = dblLongitude - 360.0
        ElseIf dblLongitude < -180 Then

            dblLongitude = dblLongitude + 360.0
        End If
        Return dblLongitude
    End Function

    ''' <summary>
    ''' Mercator projection: y = 873 - asinh(tan(lat)) × 325.016491, times ZoomFactor. For example,
    ''' 45° gives tan = 1 and asinh = 0.8814, so y = 873 - 286.5 = 586.5, which rounds to pixel row
    ''' 587 at zoom 1.
    ''' </summary>
    Private Function LatitudeToY(ByVal Latitude As Double) As Integer

        Dim LatRad As Double = DegreesToRadians(Latitude)
        Dim dblY As Double = ZoomFactor * (MapPixelLatitude0 - (ASinh(Math.Tan(LatRad)) * MapScaleLatitude))
        Return CInt(0.5 + dblY)

    End Function

    ''' <summary>
    ''' The inverse of LatitudeToY: lat = atan(sinh((873 - y / zoom) / 325.016491)).
    ''' </summary>
    Private Function YtoLatitude(ByVal Y As Int32) As Double

        Dim LatRad As Double = Math.Atan(Math.Sinh(((MapPixelLatitude0 - (Y / ZoomFactor)) / MapScaleLatitude)))

        Return (RadiansToDegrees(LatRad))

    End Function

    ''' <summary>
    ''' Computes the inverse hyperbolic sine as ln(x + sqrt(x² + 1)).
    ''' </summary>
    Private Function ASinh(ByVal dblValue As Double) As Double

        Return Math.Log(dblValue + Math.Sqrt(dblValue * dblValue + 1))

    End Function


    Private Function DegreesToRadians(ByVal degrees As Double) As Double

        Return ((degrees * Math.PI) / 180.0)

    End Function

    Private Function RadiansToDegrees(ByVal radians As Double) As Double

        Return ((radians * 180.0) / Math.PI)

    End Function

    ''' <summary>
    ''' The sign is taken off first and turned into the hemisphere letter. The fractional degrees
    ''' become minutes. For example, -120.5 with blnLongitude set gives "120° 30' W", with a degree
    ''' sign and the degrees padded to three digits.
    ''' </summary>
    Private Function FormatPosition(ByVal dblPosition As Double, _
                                    ByVal blnLongitude As Boolean) As String
        '
        ' *** Returns a string of the format "120.05°W or 150.0°E
        '
        Dim blnNegative As Boolean
        If dblPosition < 0 Then

            blnNegative = True
            dblPosition = -dblPosition
        Else
            blnNegative = False
        End If
        Dim degrees As Integer = CInt(Fix(dblPosition))

        Dim minutes As Double = 60 * (dblPosition - degrees)

        Dim strReturn As String = degrees.ToString("000") & Convert.ToChar(176) & " " & minutes.ToString("00") & "'"

        If blnNegative Then

            If blnLongitude Then
                strReturn &= " W"
            Else
                strReturn &= " S"
            End If
        Else

            If blnLongitude Then
                strReturn &= " E"
            Else
                strReturn &= " N"
            End If
        End If

        Return strReturn

    End Function

#End Region 'Coordinate math

    ''' <summary>
    ''' A callsign that matches no station, including the blank entry, passes Nothing and clears the
    ''' details.
    ''' </summary>
    Private Sub cmbCallsign_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCallsign.SelectedIndexChanged

        Dim objSOLRITRA As RMSentry = Nothing
        If dicSOLRITRA.ContainsKey(cmbCallsign.Text) Then

            objSOLRITRA = dicSOLRITRA(cmbCallsign.Text)
        End If
        ShowSOLRITRAInfo(objSOLRITRA)
        pbMapImage.Invalidate()

    End Sub

    ''' <summary>
    ''' Sets the returned channel and closes the form in every case. If no station is selected or
    ''' the channel text matches nothing, GetSelectedChannel returns Nothing.
    ''' </summary>
    Private Sub btnSelectChannel_Click(sender As Object, e As EventArgs) Handles btnSelectChannel.Click

        objSelectedChannel = Nothing
        If objSelectedSOLRITRA IsNot Nothing Then

            objSelectedChannel = FindChannel(objSelectedSOLRITRA)
            If objSelectedChannel IsNot Nothing Then

                Dim objRangeBearing As RangeBearing = RangeAndBearing(objOurPosition, objSelectedSOLRITRA.objPosition)
                ' Range and bearing are recomputed and written onto the channel object itself, so
                ' the caller receives them with the channel.
                objSelectedChannel.Range = objRangeBearing.intRange
                objSelectedChannel.Bearing = objRangeBearing.intBearing
            End If
        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Matches by rebuilding each channel's display string and comparing it with the combo text.
    ''' Channels that format identically resolve to the first one, and edited text that matches none
    ''' gives Nothing.
    ''' </summary>
    Private Function FindChannel(ByVal objSOLRITRA As RMSentry) As HFChannel

        If objSOLRITRA.lstChannel Is Nothing Then Return Nothing

        For Each objChannel As HFChannel In objSOLRITRA.lstChannel

            Dim strDisplay As String = FormatChannel(objChannel)
            If cmbChannels.Text = strDisplay Then

                Return objChannel
            End If
        Next objChannel

        Return Nothing

    End Function

    ''' <summary>
    ''' The frequency, the mode without spaces and the path quality in brackets. FindChannel depends
    ''' on this exact format to map the chosen text back to a channel.
    ''' </summary>
    Private Function FormatChannel(ByVal objChannel As HFChannel) As String

        Dim strDisplay As String = FormatFrequency(objChannel.Frequency) & _
                        " " & objChannel.Mode.Replace(" ", "") & _
                        " (" & objChannel.PathQuality.ToString & ")"

        Return strDisplay

    End Function

    ''' <summary>
    ''' Divides by 1000, keeps three decimals and pads to nine characters so the entries line up.
    ''' For example, 7102500 becomes " 7102.500".
    ''' </summary>
    Private Function FormatFrequency(ByVal intFrequency As Integer) As String

        Return Format(Convert.ToDouble(intFrequency) / 1000, "0.000").PadLeft(9)

    End Function

End Class 'SOLRITRAMap

' Shows a world map in a scrolling panel, plots each station from a dictionary, and lets the user
' pick a station and one of its channels; the caller reads the chosen channel from
' GetSelectedChannel after the form closes. Load loads and scales the map, centres it on our
' position and starts a one-shot timer. The timer builds the station dictionary and sets
' blnInitialized, which Paint and MouseDown wait for. Longitude maps linearly to pixels, latitude
' through a Mercator projection, and both scale with ZoomFactor. Zoom and centre are saved to the
' INI file on close. Option Compare Text makes the string comparisons here case-insensitive,
' including the channel text match in FindChannel.
Option Compare Text
Imports System.Collections.Generic
Imports System.Convert
Imports System.Drawing.Imaging
Imports System.Math
Imports System.IO
Imports SOLRITRA_Express.Globals

Public Class SOLRITRAMap
    Private MapName As String
    Private MapImage As Bitmap
    Private ZoomFactor As Double = 1.0
    ''' <summary>
    ''' These origin and scale constants describe the unzoomed image; every conversion applies them
    ''' first and then multiplies or divides by ZoomFactor.
    ''' </summary>
    Private MapPixelLatitude0 As Double = 873   'Map pixel location of equator (Latutude = 0)
    Private MapPixelLongitude0 As Double = 1029    'Map pixel location of 0 degrees longitude (UTC)
    ''' <summary>
    ''' Counts pixels per unit of Mercator y, asinh(tan(lat)), not per degree. At 45° that is
    ''' asinh(1) = 0.8814, and 0.8814 * 325.016 = 286.5 pixels above the equator, so Y = 873 - 286.5
    ''' rounds to 587 at zoom 1.
    ''' </summary>
    Private MapScaleLatitude As Double = 325.016491    'Map vertical scale in pixels per radian
    ''' <summary>
    ''' Longitude is linear. For example, -84° gives -84 * 5.684848 + 1029 = 551.5, which rounds to
    ''' pixel 552 at zoom 1.
    ''' </summary>
    Private MapScaleLongitude As Double = 5.684848    'Map horizontal scale in pixels per degree

    ''' <summary>
    ''' Marker sizes are in screen pixels and do not change with ZoomFactor.
    ''' </summary>
    Private intOurMarkerSize As Integer = 6
    Private intMarkerSize As Integer = 6
    Private intSelectedMarkerSize As Integer = 10

    Private intMouseX As Integer = 0
    Private intMouseY As Integer = 0

    ''' <summary>
    ''' Stops a Paint that is raised during another Paint from drawing a second time.
    ''' </summary>
    Private blnPaintBusy As Boolean = False

    ''' <summary>
    ''' Stays Nothing until the first timer tick, so every reader must check blnInitialized first.
    ''' </summary>
    Private dicSOLRITRA As SortedDictionary(Of String, RMSentry) = Nothing
    Private lstModes As New List(Of Integer)
    Private objOurPosition As LatitudeLongitude
    Private blnInitialized As Boolean = False
    Private blnHybrid As Boolean
    Private dicPathIndices As New Dictionary(Of String, String)

    Private strInitialSOLRITRA As String = ""
    ''' <summary>
    ''' ShowSOLRITRAInfo sets this, and btnSelectChannel reads it to find the channel.
    ''' </summary>
    Private objSelectedSOLRITRA As RMSentry = Nothing
    ''' <summary>
    ''' This is the form's result. It stays Nothing unless the Select button found a channel that
    ''' matches the combo text.
    ''' </summary>
    Private objSelectedChannel As HFChannel = Nothing

    ''' <summary>
    ''' strModes is a list of integers separated by semicolons, e.g. "1;3" gives lstModes {1, 3}. An
    ''' empty or non-numeric piece, such as one left by a trailing semicolon, makes Convert.ToInt32
    ''' throw here.
    ''' </summary>
    Public Sub New(strTitle As String, blnHybridArg As Boolean, strModes As String, Optional strInitialRMSarg As String = "")
        ' This call is required by the designer.
        InitializeComponent()

        Me.Text = strTitle

        blnHybrid = blnHybridArg
        strInitialSOLRITRA = strInitialRMSarg

        Dim arrModeSets() As String = strModes.Split(";"c)
        For Each strModeSet As String In arrModeSets
            lstModes.Add(Convert.ToInt32(strModeSet))
        Next

    End Sub

    Private Sub SOLRITRAMap_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Defaults to an 800 x 500 window when no position is saved.
        Globals.RestoreFormPosition(Me, "SOLRITRA Map", "Form Position", 800, 500)

        ' The saved factor is applied by ZoomImage(1) below, which also clamps it to the range 0.4
        ' to 3.5.
        ZoomFactor = objINIFile.GetDouble("SOLRITRA Map", "ZoomFactor", 1.0)

        pnlMap.AutoScroll = True

        'Get our current location
        Dim objPosition As LatitudeLongitude = Globals.GetOurPosition
        'Load map 
        MapName = strExecutionDirectory & "WorldMap.jpg"
        'Automatically size map holder to size of image
        pbMapImage.SizeMode = PictureBoxSizeMode.AutoSize

        'Stop Flicker
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        '***********************

        Dim objPhoto As Image = Nothing
        ' On failure the handler returns before the timer starts, so blnInitialized stays False
        ' and the map never draws stations or reacts to clicks.
        Try
            objPhoto = Image.FromFile(MapName, True)
        Catch ex As Exception
            Exceptions("Unable to load map image: " & MapName, True)
            MessageBox.Show("Unable to load map image file: " & MapName)
            Exit Sub
        End Try

        ' Image.FromFile keeps the file open until the image is disposed. Copying into a new
        ' Bitmap first lets objPhoto be released at once.
        MapImage = New Drawing.Bitmap(objPhoto)
        objPhoto.Dispose()
        ' A change of 1 does not alter ZoomFactor. It only builds the first scaled image for the
        ' PictureBox.
        ZoomImage(1)

        objOurPosition = Globals.GetOurPosition
        objPosition = objOurPosition
        ' Centring must come after ZoomImage, because SetCenter works in pixels of the current
        ' zoom.
        SetCenter(objPosition)

        'Show SOLRITRA station locations when the timer fires.
        Timer1.Enabled = True

    End Sub

    Private Sub SOLRITRAMap_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        objINIFile.WriteDouble("SOLRITRA Map", "ZoomFactor", ZoomFactor)

        Dim objLoc As Globals.LatitudeLongitude = GetCenter()
        objINIFile.WriteDouble("SOLRITRA Map", "Center Latitude", objLoc.dblLatitude)
        objINIFile.WriteDouble("SOLRITRA Map", "Center Longitude", objLoc.dblLongitude)

        Globals.SaveFormPosition(Me, "SOLRITRA Map", "Form Position")

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabling the timer first makes the tick run once, after the form has loaded.
        Timer1.Enabled = False

        If dicSOLRITRA Is Nothing Then
            dicSOLRITRA = Globals.MakeSOLRITRADictionary(lstModes, blnHybrid)
        End If

        'Add stations to combo box in alphabetic order
        cmbCallsign.Items.Clear()
        ' The blank first entry lets the user clear the selection, because a blank key is not
        ' found in the dictionary.
        cmbCallsign.Items.Add("")

        ' SortedDictionary enumerates in key order, which keeps the combo list alphabetical.
        For Each kvp As KeyValuePair(Of String, Globals.RMSentry) In dicSOLRITRA
            cmbCallsign.Items.Add(kvp.Key)
        Next

        ' This is set only after dicSOLRITRA exists. Paint and MouseDown read dicSOLRITRA and do nothing
        ' until then.
        blnInitialized = True

        'If there is a selected SOLRITRA, redraw to show it.
        If dicSOLRITRA.ContainsKey(strInitialSOLRITRA) Then
            cmbCallsign.Text = strInitialSOLRITRA
            Dim objSOLRITRA As Globals.RMSentry = dicSOLRITRA(strInitialSOLRITRA)
            ShowSOLRITRAInfo(objSOLRITRA)
        Else
            cmbCallsign.Text = ""
        End If

        pbMapImage.Invalidate()

    End Sub

    ''' <summary>
    ''' Returns Nothing when the form was closed any way other than through a successful channel
    ''' selection.
    ''' </summary>
    Public Function GetSelectedChannel() As Globals.HFChannel
        Return objSelectedChannel
    End Function

    Private Function GetCenter() As Globals.LatitudeLongitude
        Dim objLoc As New Globals.LatitudeLongitude(True)

        ' Scroll offset plus half the panel size gives the image pixel at the panel centre. Width
        ' / 2 is a floating division that rounds on assignment to Integer.
        Dim X As Integer = pnlMap.HorizontalScroll.Value + pnlMap.Width / 2
        Dim Y As Integer = pnlMap.VerticalScroll.Value + pnlMap.Height / 2

        objLoc.dblLatitude = YtoLatitude(Y)
        objLoc.dblLongitude = XtoLongitude(X)

        Return objLoc

    End Function

    ''' <summary>
    ''' Turns a map position into a scroll offset that puts it at the panel centre. The offset is
    ''' clamped to at least 0 and at most the scroll Maximum, so points near the edges cannot be
    ''' fully centred.
    ''' </summary>
    Private Sub SetCenter(objLoc As Globals.LatitudeLongitude)
        Dim X As Integer = Max(0, LongitudeToX(objLoc.dblLongitude) - pnlMap.Width \ 2)
        Dim Y As Integer = Max(0, LatitudeToY(objLoc.dblLatitude) - pnlMap.Height \ 2)

        Dim intNewX As Integer = Min(pnlMap.HorizontalScroll.Maximum, X)
        ' The value is assigned twice as a common WinForms workaround, because one assignment to
        ' an AutoScroll panel's scrollbar does not always move the content.
        pnlMap.HorizontalScroll.Value = intNewX
        pnlMap.HorizontalScroll.Value = intNewX

        Dim intNewY As Integer = Min(pnlMap.VerticalScroll.Maximum, Y)
        pnlMap.VerticalScroll.Value = intNewY
        pnlMap.VerticalScroll.Value = intNewY

    End Sub

    Private Sub DrawMap()
        'Draw map with cursor
        Cursor = Cursors.WaitCursor

        Cursor = Cursors.Default

        pbMapImage.Invalidate()

    End Sub

    ''' <summary>
    ''' Stores the last pointer position in image pixels. MouseDown uses these stored values rather
    ''' than its own event arguments.
    ''' </summary>
    Private Sub pbMapImage_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pbMapImage.MouseMove
        intMouseX = e.X
        intMouseY = e.Y

    End Sub

    ''' <summary>
    ''' A click away from every station finds Nothing, which clears the selection and the range and
    ''' bearing fields.
    ''' </summary>
    Private Sub pbMapImage_MouseDown(sender As Object, e As MouseEventArgs) Handles pbMapImage.MouseDown
        If blnInitialized Then
            Dim objSOLRITRA As RMSentry = FindClosestSOLRITRA(intMouseX, intMouseY)
            ShowSOLRITRAInfo(objSOLRITRA)
            pbMapImage.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Each call first clears the channel list and disables Select, so Select is enabled only when
    ''' the new station has at least one channel. Range comes from RangeAndBearing, and miles are
    ''' converted from dblRange. Bearing is padded to three digits, so 7 shows as "007".
    ''' </summary>
    Private Sub ShowSOLRITRAInfo(objSOLRITRA As RMSentry)
        objSelectedSOLRITRA = objSOLRITRA

        'Fill talkback field with distance and bearing.
        cmbChannels.Items.Clear()
        btnSelectChannel.Enabled = False

        If Not objSOLRITRA Is Nothing Then
            cmbCallsign.Text = objSOLRITRA.strCallsign

            Dim objRangeBearing As Globals.RangeBearing = Globals.RangeAndBearing(objOurPosition, objSOLRITRA.objPosition)
            Dim intRange As Integer = objRangeBearing.intRange

            'Assign Channels to combo box and select the best one
            If blnDistanceMiles Then
                intRange = ConvertToMiles(objRangeBearing.dblRange)
                lblRangeUnits.Text = "miles"
            Else
                lblRangeUnits.Text = "km"
            End If
            txtRange.Text = intRange.ToString
            txtBearing.Text = objRangeBearing.intBearing.ToString("000")

            ' The channel list was cleared above, so the count test passes here. And evaluates
            ' both sides, which is harmless because both are plain reads.
            If objSOLRITRA.lstChannel IsNot Nothing And cmbChannels.Items.Count = 0 Then
                For Each objChannel As HFChannel In objSOLRITRA.lstChannel
                    Dim strChannel As String = FormatChannel(objChannel)
                    cmbChannels.Items.Add(strChannel)
                Next
                If cmbChannels.Items.Count > 0 Then
                    ' The first channel, in lstChannel order, is preselected.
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
    ''' Converts the click to degrees and compares lat² + lon² in plain degrees against 2.0. The
    ''' limit applies to the squared sum, so the effective radius is about 1.41°: a point 1° off in
    ''' both lat and lon scores exactly 2.0 and is rejected.
    ''' </summary>
    Private Function FindClosestSOLRITRA(X As Integer, Y As Integer) As Globals.RMSentry

        'Select closest station (within 2 degrees)
        Dim dblMaxAngularDistance As Double = 2.0
        Dim objCursorPosition As New LatitudeLongitude(True)
        objCursorPosition.dblLatitude = YtoLatitude(Y)
        objCursorPosition.dblLongitude = XtoLongitude(X)

        Dim objResult As RMSentry = Nothing
        Dim dblSmallestDistance As Double = 1.0E+20

        For Each kvp As KeyValuePair(Of String, RMSentry) In dicSOLRITRA
            Dim objSOLRITRA As RMSentry = kvp.Value

            Dim dblDeltaLat As Double = objCursorPosition.dblLatitude - objSOLRITRA.objPosition.dblLatitude
            Dim dblDeltaLon As Double = objCursorPosition.dblLongitude - objSOLRITRA.objPosition.dblLongitude

            Dim dblDistance As Double = dblDeltaLon * dblDeltaLon + dblDeltaLat * dblDeltaLat
            ' The first station within the limit is taken, and a later one replaces it only if
            ' strictly closer. On a tie, the station with the alphabetically earlier key wins.
            If dblDistance < dblMaxAngularDistance AndAlso (objResult Is Nothing Or dblDistance < dblSmallestDistance) Then
                dblSmallestDistance = dblDistance
                objResult = objSOLRITRA
            End If
        Next

        ' Returns Nothing when no station is inside the limit or dicSOLRITRA is empty.
        Return objResult

    End Function

    ''' <summary>
    ''' Takes an "HH-HH" range of UTC hours, with both ends inclusive. A wrapped range such as
    ''' "22-02" passes at 23 (start &lt;= hour) and at 01 (end + 1 &gt; hour) and fails at 10. Text
    ''' that does not parse, or has no dash, keeps the defaults 0-23 and returns True.
    ''' </summary>
    Private Function CheckChannelHours(strHours As String) As Boolean
        'Check if current hour matches hours of channel

        CheckChannelHours = False

        If strHours = "00-23" Then Return True

        Dim strSplit() As String
        Dim intCurrentHour As Integer = System.DateTime.UtcNow.Hour
        Dim intStartHour As Integer = 0
        Dim intEndHour As Integer = 23

        Try
            strSplit = strHours.Split("-"c)
            If strSplit.Length = 2 Then
                intStartHour = Convert.ToInt32(strSplit(0))
                intEndHour = Convert.ToInt32(strSplit(1))
            End If

        Catch ex As Exception

        End Try

        Dim blnEnabled As Boolean = False
        If intStartHour = 0 And intEndHour = 23 Then
            Return True
        ElseIf intStartHour > intEndHour Then 'Start is greater than hour
            If intStartHour <= intCurrentHour Or intEndHour + 1 > intCurrentHour Then
                Return True
            End If
        Else 'Start is less than hour
            If intStartHour <= intCurrentHour And intEndHour + 1 > intCurrentHour Then
                Return True
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Markers are drawn on a copy of the scaled map, so pbMapImage.Image stays clean and every
    ''' paint redraws all markers from scratch. Drawing order puts the selection ring above the
    ''' stations and our own marker on top.
    ''' </summary>
    Private Sub pbMapImage_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pbMapImage.Paint
        'Copy map image onto current graphics

        If blnInitialized = False Then
            Exit Sub
        End If

        If blnPaintBusy Then Exit Sub

        blnPaintBusy = True

        ' A new full-size copy is built on every paint, and it is disposed below once it has been
        ' drawn.
        Dim objBitmap As Bitmap
        objBitmap = New Bitmap(pbMapImage.Image)
        Dim g As Graphics
        g = Graphics.FromImage(objBitmap)

        'Draw all stations first, then mark the selected one
        For Each kvp As KeyValuePair(Of String, RMSentry) In dicSOLRITRA
            Dim objSOLRITRA As RMSentry = kvp.Value
            DrawSOLRITRA(g, objSOLRITRA)
        Next

        MarkSelectedSOLRITRA(g)
        DrawOurMarker(g)

        e.Graphics.DrawImage(objBitmap, 0, 0)

        g.Dispose()
        g = Nothing
        objBitmap.Dispose()
        objBitmap = Nothing
        blnPaintBusy = False

    End Sub

    ''' <summary>
    ''' Our marker is a 6-pixel green-yellow ring with a red dot of 6 \ 4 = 1 pixel at its centre.
    ''' </summary>
    Private Sub DrawOurMarker(g As Graphics)
        'Our location
        Dim ourPen As Pen
        ourPen = New Pen(Color.GreenYellow, 2)
        Dim tailPen As Pen
        tailPen = New Pen(Color.FromArgb(200, 120, 0, 0), 1)

        Dim intOurX As Integer = LongitudeToX(objOurPosition.dblLongitude)
        Dim intOurY As Integer = LatitudeToY(objOurPosition.dblLatitude)

        ' Max(0, …) pushes markers near the top or left edge inward, so they are not cut off.
        Dim intOurULX As Integer = Max(0, intOurX - (intOurMarkerSize \ 2))
        Dim intOurULY As Integer = Max(0, intOurY - (intOurMarkerSize \ 2))
        g.DrawEllipse(ourPen, intOurULX, intOurULY, intOurMarkerSize, intOurMarkerSize)

        Dim intCenterMarker As Integer = intOurMarkerSize \ 4
        intOurULX = Max(0, intOurX - (intCenterMarker \ 2))
        intOurULY = Max(0, intOurY - (intCenterMarker \ 2))
        Dim ourCenterPen As New Pen(Color.Red, 1)
        g.DrawEllipse(ourCenterPen, intOurULX, intOurULY, intCenterMarker, intCenterMarker)

    End Sub
    ''' <summary>
    ''' Ring colour shows the station's best path quality against the global thresholds: green at or
    ''' above intMinQualityGreen, orange at or above intMinQualityYellow, otherwise red.
    ''' </summary>
    Private Sub DrawSOLRITRA(g As Graphics, objSOLRITRA As Globals.RMSentry)

        'Convert to pixel coordinates
        Dim intX As Integer = LongitudeToX(objSOLRITRA.objPosition.dblLongitude)
        Dim intY As Integer = LatitudeToY(objSOLRITRA.objPosition.dblLatitude)

        'Set marker color based on quality
        Dim MarkerPen As Pen
        Dim TailPen As Pen
        Dim CenterPen As Pen

        If objSOLRITRA.intBestPathQuality >= intMinQualityGreen Then
            MarkerPen = New Pen(Color.FromArgb(200, 10, 200, 10), 2)
        ElseIf objSOLRITRA.intBestPathQuality >= intMinQualityYellow Then
            MarkerPen = New Pen(Color.Orange, 2)
        Else
            MarkerPen = New Pen(Color.FromArgb(200, 200, 10, 10), 2)
        End If

        TailPen = New Pen(Color.FromArgb(200, 120, 0, 0), 1)

        If intX < 0 Then intX = 0
        If intY < 0 Then intY = 0
        ' Keeps the ring at least 1 pixel wide, since the marker size is a field that could be
        ' changed.
        If intMarkerSize < 1 Then intMarkerSize = 1
        Dim intMarkerULX As Integer = Max(0, intX - (intMarkerSize \ 2))
        Dim intMarkerULY As Integer = Max(0, intY - (intMarkerSize \ 2))
        g.DrawEllipse(MarkerPen, intMarkerULX, intMarkerULY, intMarkerSize, intMarkerSize)

        ' With the default size of 6, the yellow centre dot is 6 \ 4 = 1 pixel.
        Dim intCenterMarker As Integer = intMarkerSize \ 4
        intMarkerULX = Max(0, intX - (intCenterMarker \ 2))
        intMarkerULY = Max(0, intY - (intCenterMarker \ 2))
        CenterPen = New Pen(Color.Yellow, 1)
        g.DrawEllipse(CenterPen, intMarkerULX, intMarkerULY, intCenterMarker, intCenterMarker)
        MarkerPen.Dispose()
        TailPen.Dispose()
        CenterPen.Dispose()

    End Sub

    ''' <summary>
    ''' The highlighted station is whichever key matches the combo text, which can differ from
    ''' objSelectedSOLRITRA. It gets a 10-pixel gold ring.
    ''' </summary>
    Private Sub MarkSelectedSOLRITRA(g As Graphics)

        If dicSOLRITRA.ContainsKey(cmbCallsign.Text) Then
            Dim objSOLRITRA As RMSentry = dicSOLRITRA(cmbCallsign.Text)
            Dim intX As Integer = LongitudeToX(objSOLRITRA.objPosition.dblLongitude)
            Dim intY As Integer = LatitudeToY(objSOLRITRA.objPosition.dblLatitude)

            Dim intMarkerULX As Integer = Max(0, intX - (intSelectedMarkerSize \ 2))
            Dim intMarkerULY As Integer = Max(0, intY - (intSelectedMarkerSize \ 2))
            Dim CenterPen As New Pen(Color.Gold, 1)
            g.DrawEllipse(CenterPen, intMarkerULX, intMarkerULY, intSelectedMarkerSize, intSelectedMarkerSize)
        End If

    End Sub

    Private Sub btnZoomIn_Click(sender As Object, e As EventArgs) Handles btnZoomIn.Click
        ' 1.4 and 0.75 are not inverses: zooming in then out from 1.0 gives 1.05, not 1.0.
        ZoomImage(1.4)

    End Sub

    Private Sub btnZoomOut_Click(sender As Object, e As EventArgs) Handles btnZoomOut.Click
        ZoomImage(0.75)

    End Sub

    ''' <summary>
    ''' The centre is read with the old zoom before ZoomFactor changes, then restored with the new
    ''' one. Each zoom resamples the original MapImage rather than the current scaled image.
    ''' Repeated zoom-ins go 1.4, 1.96, 2.744, then clamp to 3.5.
    ''' </summary>
    Private Sub ZoomImage(ZoomChange As Double)

        'Store current center
        Dim objPosition As Globals.LatitudeLongitude = GetCenter()

        'Set max and min zoom values
        Dim dblNewZoomFactor As Double = ZoomFactor * ZoomChange
        If dblNewZoomFactor > 3.5 Then
            dblNewZoomFactor = 3.5
        ElseIf dblNewZoomFactor < 0.4 Then
            dblNewZoomFactor = 0.4
        End If

        'Create a new image at the new scale
        Dim bm As New Bitmap(MapImage, CType(MapImage.Width * dblNewZoomFactor, Integer), CType(MapImage.Height * dblNewZoomFactor, Integer))
        'Get a graphics object from the new image
        Dim gr As Graphics = Graphics.FromImage(bm)
        'Use Hight quality bicubic interpolation to keep it sharp
        gr.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        gr.Dispose()
        'Set the PictureBox Image property to this new, larger image
        Dim objOldImage As Image = Me.pbMapImage.Image
        ' The PictureBox is switched to the new image before the old one is disposed, so it never
        ' holds a disposed image.
        Me.pbMapImage.Image = Nothing
        Me.pbMapImage.Image = bm
        If objOldImage IsNot Nothing Then objOldImage.Dispose()
        ' ZoomFactor must change before SetCenter, which converts the saved position at the new
        ' scale.
        ZoomFactor = dblNewZoomFactor

        'Center new image on previous position.
        SetCenter(objPosition)

        pbMapImage.Invalidate()

    End Sub

    ''' <summary>
    ''' Only longitudes west of about -181° (1029 / 5.684848) give a negative pixel; those are
    ''' recomputed from 360 minus the longitude.
    ''' </summary>
    Private Function LongitudeToX(Longitude As Double) As Integer
        Dim dblLongitudeInPixels As Double = ZoomFactor * (Longitude * MapScaleLongitude + MapPixelLongitude0)

        'Valid for Georgia, but may be off by a degree for California
        'Make sure California longitudes are still on side of world-centered map
        If dblLongitudeInPixels < 0.0 Then
            Longitude = 360.0 - Longitude
            dblLongitudeInPixels = ZoomFactor * (Longitude * MapScaleLongitude + MapPixelLongitude0)
        End If
        Return CType(0.5 + dblLongitudeInPixels, Integer)

    End Function

    ''' <summary>
    ''' This is the inverse of LongitudeToX, wrapped into ±180°. Pixel 552 at zoom 1 gives (552 -
    ''' 1029) / 5.684848 = -83.9°.
    ''' </summary>
    Private Function XtoLongitude(X As Integer) As Double
        Dim dblLongitude As Double = (X / ZoomFactor - MapPixelLongitude0) / MapScaleLongitude

        ''Make sure it's not more than 180 degrees
        If dblLongitude > 180.0 Then
            dblLongitude = dblLongitude - 360.0
        ElseIf dblLongitude < -180.0 Then
            dblLongitude = dblLongitude + 360.0
        End If

        Return dblLongitude

    End Function

    ''' <summary>
    ''' Mercator: y = asinh(tan(lat)), measured upward from the equator row. At ±90° tan grows
    ''' without bound, so the poles fall far off the image.
    ''' </summary>
    Private Function LatitudeToY(Latitude As Double) As Integer
        Dim dblLatitudeRadians As Double = DegreesToRadians(Latitude)
        Dim dblHyperbolicLatitude As Double = ASinh(Tan(dblLatitudeRadians))
        Dim dblYPixels As Double = ZoomFactor * (MapPixelLatitude0 - dblHyperbolicLatitude * MapScaleLatitude)
        Return CInt(0.5 + dblYPixels)

    End Function

    ''' <summary>
    ''' This is the inverse of LatitudeToY: atan(sinh(y)) undoes asinh(tan(lat)).
    ''' </summary>
    Private Function YtoLatitude(Y As Integer) As Double
        Dim dblHyperbolicLatitude As Double = (MapPixelLatitude0 - Y / ZoomFactor) / MapScaleLatitude
        Dim dblLatitudeRadians As Double = Atan(Sinh(dblHyperbolicLatitude))
        Return RadiansToDegrees(dblLatitudeRadians)

    End Function

    ''' <summary>
    ''' Computes asinh(x) as ln(x + √(x² + 1)).
    ''' </summary>
    Private Function ASinh(dblValue As Double) As Double
        Return Log(dblValue + Sqrt(dblValue * dblValue + 1.0))

    End Function

    Private Function DegreesToRadians(degrees As Double) As Double
        Return degrees * PI / 180.0

    End Function

    Private Function RadiansToDegrees(radians As Double) As Double
        Return radians * 180.0 / PI

    End Function

    ''' <summary>
    ''' Formats degrees and whole minutes with a hemisphere letter: -84.5 as a longitude gives "084°
    ''' 30' W". Minutes are rounded by the "00" format, so 12.999° shows as "012° 60'".
    ''' </summary>
    Private Function FormatPosition(dblPosition As Double, blnLongitude As Boolean) As String
        Dim blnNegative As Boolean

        'Convert to degrees minutes seconds and format string
        If dblPosition < 0 Then
            blnNegative = True
            dblPosition = -dblPosition
        Else
            blnNegative = False
        End If

        Dim intDegrees As Integer = CInt(Fix(dblPosition))
        Dim dblMinutes As Double = 60 * (dblPosition - intDegrees)

        Dim strResult As String = intDegrees.ToString("000") & Convert.ToChar(176) & " " & dblMinutes.ToString("00") & "'"

        If blnNegative Then
            If blnLongitude Then
                strResult = strResult & " W"
            Else
                strResult = strResult & " S"
            End If
        Else
            If blnLongitude Then
                strResult = strResult & " E"
            Else
                strResult = strResult & " N"
            End If
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Any text that is not a key, including the blank entry, clears the station details.
    ''' </summary>
    Private Sub cmbCallsign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallsign.SelectedIndexChanged
        Dim objSOLRITRA As Globals.RMSentry = Nothing
        If dicSOLRITRA.ContainsKey(cmbCallsign.Text) Then
            objSOLRITRA = dicSOLRITRA(cmbCallsign.Text)
        End If
        ShowSOLRITRAInfo(objSOLRITRA)

        pbMapImage.Invalidate()

    End Sub

    ''' <summary>
    ''' The form closes whether or not a channel was found. Range and bearing are written onto the
    ''' same channel object that sits in the station's lstChannel.
    ''' </summary>
    Private Sub btnSelectChannel_Click(sender As Object, e As EventArgs) Handles btnSelectChannel.Click
        objSelectedChannel = Nothing

        If objSelectedSOLRITRA IsNot Nothing Then
            objSelectedChannel = FindChannel(objSelectedSOLRITRA)
            If objSelectedChannel IsNot Nothing Then
                Dim objRB As RangeBearing = RangeAndBearing(objOurPosition, objSelectedSOLRITRA.objPosition)
                objSelectedChannel.Range = objRB.intRange
                objSelectedChannel.Bearing = objRB.intBearing
            End If
        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Matches by formatted text, case-insensitively because of Option Compare Text. If two
    ''' channels format the same, the first one in the list is returned.
    ''' </summary>
    Private Function FindChannel(objSOLRITRA As RMSentry) As HFChannel
        If objSOLRITRA.lstChannel Is Nothing Then Return Nothing

        For Each objChannel As HFChannel In objSOLRITRA.lstChannel
            Dim strChannel As String = FormatChannel(objChannel)
            If cmbChannels.Text = strChannel Then
                Return objChannel
            End If
        Next

        Return Nothing
    End Function

    Private Function FormatChannel(objChannel As HFChannel) As String
        ' Removes spaces from the mode, e.g. a frequency of 14105 with mode "ABC 500" and quality
        ' 85 gives "   14.105 ABC500 (85)".
        Return FormatFrequency(objChannel.Frequency) & " " & objChannel.Mode.Replace(" ", "") & " (" & objChannel.PathQuality.ToString & ")"
    End Function

    Private Function FormatFrequency(intFrequency As Integer) As String
        ' Divides by 1000, keeps three decimals and right-aligns to 9 characters so the entries
        ' line up in the list.
        Return Format((Convert.ToDouble(intFrequency) / 1000.0), "0.000").PadLeft(9)
    End Function
End Class

' Shows a zoomable world map in a dialog where the user drags out a forecast area or picks one
' spot, then chooses items, forecast length, hour step and resolution, and turns the choice into a
' request string. The caller passes saved settings in with SetParameters before the form loads.
' Form1_Load applies them through ParseParameters. After the dialog closes, the caller reads
' GetParameterString to save settings and GetRequest for the request text. The selection is held
' as pixels on the zoomed image, so every zoom change re-maps it through latitude and longitude
' using a Mercator-style projection scaled by m_ZoomFactor. Option Compare Text makes the string
' Select Case matches below case-insensitive.
Option Compare Text
Imports System.Drawing.Drawing2D
Imports System.Math

''' <summary>
''' Holds one selection at a time: in Area mode the rectangle between m_StartPoint and m_MousePoint,
''' and in Spot mode the point m_MousePoint alone.
''' </summary>
Public Class MapRegion
    ''' <summary>
    ''' Saved settings string from SetParameters, read once by ParseParameters during load; an empty
    ''' string leaves every setting at its default.
    ''' </summary>
    Dim m_strMapParameters As String = ""
    Dim m_MapName As String
    ''' <summary>
    ''' Scale of the displayed map against m_Image; ZoomImage keeps it within 0.4 to 1.5, and every
    ''' pixel/geographic conversion multiplies or divides by it.
    ''' </summary>
    Dim m_ZoomFactor As Double = 0.45
    ''' <summary>
    ''' Projection constants for the unzoomed map: latitude 0 lies at row m_MapPixelLatitude0 and
    ''' longitude 0 at column m_MapPixelLongitude0, before the zoom is applied.
    ''' </summary>
    Dim m_MapPixelLatitude0 As Double = 873.0
    Dim m_MapPixelLongitude0 As Double = 1029.0
    ''' <summary>
    ''' Pixels per unit of the Mercator ordinate (latitude) and per degree (longitude) on the
    ''' unzoomed map, as used by LatitudeToY and LongitudeToX.
    ''' </summary>
    Dim m_MapScaleLatitude As Double = 325.016491
    Dim m_MapScaleLongitude As Double = 5.684848
    ''' <summary>
    ''' First corner of the selection, set on mouse down, in pixels of the currently zoomed image.
    ''' </summary>
    Dim m_StartPoint As Point = New Point
    ''' <summary>
    ''' Second corner of the selection, moved while the left button is held; in Spot mode this alone
    ''' is the chosen spot.
    ''' </summary>
    Dim m_MousePoint As Point = New Point
    Dim m_blnDragMap As Boolean = False
    ''' <summary>
    ''' Full-size source map; each zoom builds a fresh scaled copy from it, so repeated zooming does
    ''' not compound scaling loss.
    ''' </summary>
    Dim m_Image As Bitmap
    Dim m_Region As Rectangle
    ''' <summary>
    ''' Set by ZoomImage so the next paint re-applies m_intHscroll and m_intVscroll after the
    ''' picture box has taken the new image size.
    ''' </summary>
    Dim m_blnSetScroll As Boolean = False
    Dim m_intHscroll As Integer = 0
    Dim m_intVscroll As Integer = 156
    Dim m_Latitude As Double
    Dim m_Longitude As Double
    ''' <summary>
    ''' Chosen request kind; read from and written to the INI file under GRIB / GRIB type as its
    ''' integer value.
    ''' </summary>
    Dim m_enmGRIBtype As GRIBtype = MapRegion.GRIBtype.GRIBtypeArea
    ''' <summary>
    ''' Diameter in pixels of the home (GPS) circle; intMarkerSize is the same for the spot marker.
    ''' </summary>
    Dim intHomeSize As Integer = 8
    Dim intMarkerSize As Integer = 14
    Public Enum GRIBtype
        GRIBtypeArea = 1
        GRIBtypeSpot = 2
    End Enum
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        pnlMap.AutoScroll = True
        m_MapName = (strExecutionDirectory & "WorldMap.jpg").Replace("\", "/") ' Mono's Image.FromFile takes no "\"
        pbMapImage.SizeMode = PictureBoxSizeMode.AutoSize
        ' All painting in WM_PAINT with double buffering reduces flicker while the overlay is
        ' redrawn on every mouse move.
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        ' Bitmap.FromFile keeps WorldMap.jpg open for as long as m_Image is alive.
        ' A missing map is a blank placeholder of the map's size
        m_Image = If(IO.File.Exists(m_MapName), Bitmap.FromFile(m_MapName, True), New Bitmap(2058, 1746))
        ' These limits must be set before ParseParameters, which may assign a saved resolution
        ' that has to lie within them.
        updnResolution.DecimalPlaces = 1
        updnResolution.Minimum = 0.5
        updnResolution.Maximum = 50
        updnResolution.Increment = 0.5
        ' The INI integer is cast to the enum; only the values 1 and 2 get a combo text below.
        m_enmGRIBtype = objINIFile.GetInteger("GRIB", "GRIB type", GRIBtype.GRIBtypeArea)
        Select Case m_enmGRIBtype
            Case GRIBtype.GRIBtypeArea
                cmbGRIBtype.Text = "Area"
            Case GRIBtype.GRIBtypeSpot
                cmbGRIBtype.Text = "Spot"
        End Select
        EnableGRIBdimensions()
        ' Must run last: it relies on the map image, the GRIB type and the resolution range set
        ' above.
        ParseParameters()
    End Sub

    Private Sub MapRegion_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    ''' <summary>
    ''' Builds the settings string that ParseParameters reads back, as key:value pairs joined by
    ''' '|', such as
    ''' Z:0.45|HS:0|VS:156|Wind:True|...|RES:0.5|Left:120|Right:240|Top:80|Bottom:150|Time:00.00.
    ''' Validation runs first so FD and FH are never blank.
    ''' </summary>
    Public Function GetParameterString() As String
        ValidateGribParameters()

        Dim strParam As String
        strParam = "Z:" & m_ZoomFactor.ToString
        strParam = strParam & "|HS:" & pnlMap.HorizontalScroll.Value.ToString & "|VS:" & pnlMap.VerticalScroll.Value.ToString
        strParam = strParam & "|Wind:" & chkItemWind.Checked.ToString
        strParam = strParam & "|Waves:" & chkItemWaves.Checked.ToString
        strParam = strParam & "|Rain:" & chkItemRain.Checked.ToString
        strParam = strParam & "|PRMSL:" & chkItemPRMSL.Checked.ToString
        strParam = strParam & "|HGT500:" & chkItemHGT500.Checked.ToString
        strParam = strParam & "|SFCTMP:" & chkItemSFCTMP.Checked.ToString
        strParam = strParam & "|TMP500:" & chkItemTMP500.Checked.ToString
        strParam = strParam & "|LFTX:" & chkItemLFTX.Checked.ToString
        strParam = strParam & "|FD:" & cmbForecastDays.Text & "|FH:" & cmbForecastHours.Text

        Dim intl As Integer
        Dim intr As Integer
        Dim intt As Integer
        Dim intb As Integer
        Dim strResolution As String
        strResolution = updnResolution.Value.ToString
        strParam = strParam & "|RES:" & strResolution
        ' Corners are saved normalised, so Left is not greater than Right and Top is not greater
        ' than Bottom, whichever way the user dragged; they are pixels at the zoom saved in Z.
        If m_StartPoint.X < m_MousePoint.X Then
            intl = m_StartPoint.X
            intr = m_MousePoint.X
        Else
            intl = m_MousePoint.X
            intr = m_StartPoint.X
        End If
        If m_StartPoint.Y < m_MousePoint.Y Then
            intt = m_StartPoint.Y
            intb = m_MousePoint.Y
        Else
            intt = m_MousePoint.Y
            intb = m_StartPoint.Y
        End If
        strParam = strParam & "|Left:" & intl.ToString
        strParam = strParam & "|Right:" & intr.ToString
        strParam = strParam & "|Top:" & intt.ToString
        strParam = strParam & "|Bottom:" & intb.ToString
        ' ':' separates key from value, so the time's colon is stored as '.' and ParseParameters
        ' turns it back.
        strParam = strParam & "|Time:" & txtTimeOfDay.Text.Replace(":", ".")

        Return strParam
    End Function
    ''' <summary>
    ''' Only stores the string; it takes effect when the form loads, so it has to be called before
    ''' the form is shown.
    ''' </summary>
    Public Sub SetParameters(ByVal strParam As String)
        m_strMapParameters = strParam
    End Sub
    ''' <summary>
    ''' Resets every setting to its default, then overrides it from m_strMapParameters. It moves the
    ''' selection to the GPS location if one is known, and redraws the map at the restored zoom.
    ''' </summary>
    Private Sub ParseParameters()
        Dim strParam As String()       ' array of parameters
        Dim strParams As String()
        Dim strCurrentParam As String = ""
        ' Default map settings if we don't get any from the parameter list
        m_ZoomFactor = 0.45
        m_intHscroll = 0
        m_intVscroll = 0
        chkItemWind.Checked = True
        chkItemWaves.Checked = True
        chkItemRain.Checked = False
        chkItemPRMSL.Checked = True
        chkItemHGT500.Checked = False
        chkItemSFCTMP.Checked = False
        chkItemTMP500.Checked = False
        chkItemLFTX.Checked = False
        cmbForecastDays.SelectedText = "2"
        cmbForecastDays.SelectedIndex = 2
        cmbForecastDays.Text = "2"
        cmbForecastHours.SelectedText = "3"
        updnResolution.Value = 0.5
        txtTimeOfDay.Text = "00:00"
        Try
            ' Parse the map paramters, there should be strings containing
            ' Z = map scale when saved  (used to set the correst map zoom when restored)

            strParam = m_strMapParameters.Split("|")
            For Each strCurrentParam In strParam
                strParams = strCurrentParam.Split(":")
                Select Case strParams(0)
                    Case Is = "Z"
                        m_ZoomFactor = ConvertStringToDouble(strParams(1), "")
                    Case Is = "HS"
                        ' Implicit String-to-Integer conversion of the saved scroll value.
                        m_intHscroll = strParams(1)
                    Case Is = "VS"
                        m_intVscroll = strParams(1)
                    Case Is = "Wind"
                        ' 'True'/'False' as written by GetParameterString convert back to Boolean
                        ' implicitly.
                        chkItemWind.Checked = strParams(1)
                    Case Is = "Waves"
                        chkItemWaves.Checked = strParams(1)
                    Case Is = "Rain"
                        chkItemRain.Checked = strParams(1)
                    Case Is = "PRMSL"
                        chkItemPRMSL.Checked = strParams(1)
                    Case Is = "LFTX"
                        chkItemLFTX.Checked = strParams(1)
                    Case Is = "HGT500"
                        chkItemHGT500.Checked = strParams(1)
                    Case Is = "SFCTMP"
                        chkItemSFCTMP.Checked = strParams(1)
                    Case Is = "TMP500"
                        chkItemTMP500.Checked = strParams(1)
                    Case Is = "FD"
                        If Not (strParams(1) = "") Then cmbForecastDays.Text = strParams(1)
                    Case Is = "FH"
                        If Not (strParams(1) = "") Then cmbForecastHours.Text = strParams(1)
                    Case Is = "RES"
                        ' The saved value has to fall within updnResolution's range of 0.5 to 50
                        ' set in Form1_Load.
                        updnResolution.Value = Convert.ToDecimal(strParams(1))
                    Case Is = "Left"
                        ' Left/Top go to m_StartPoint and Right/Bottom to m_MousePoint, so a
                        ' restored selection is already normalised.
                        m_StartPoint.X = strParams(1)
                    Case Is = "Right"
                        m_MousePoint.X = strParams(1)
                    Case Is = "Top"
                        m_StartPoint.Y = strParams(1)
                    Case Is = "Bottom"
                        m_MousePoint.Y = strParams(1)
                    Case Is = "Time"
                        txtTimeOfDay.Text = strParams(1).Replace(".", ":")
                End Select
            Next
        Catch ex As Exception
            If Me Is Nothing Then Return
            ' A failing piece ends the loop; values parsed before it are kept and the rest stay at
            ' their defaults.
            Exceptions("Exception parasing MapRegion parameter " & strCurrentParam & ": " & Err.Description, True)
        End Try
        Try
            ' With a known GPS location, the restored selection is moved while keeping its size:
            ' an area is centred on the location, and a spot is placed on it.
            If strGPSLocation <> "" Then
                'adjust location of map region to GPS location
                If m_enmGRIBtype = GRIBtype.GRIBtypeArea Then
                    'need to center the grib region on the gps location
                    Dim l As Integer = m_MousePoint.X - m_StartPoint.X
                    If l < 0 Then l = -l
                    Dim w As Integer = m_MousePoint.Y - m_StartPoint.Y
                    If w < 0 Then w = -w
                    ' Example: for a 100 by 60 pixel box and a GPS pixel of (500, 300),
                    ' m_MousePoint becomes (550, 330) and m_StartPoint becomes (450, 270).
                    m_MousePoint.X = LongitudeToX(dblGPSLongitude) + l \ 2
                    m_MousePoint.Y = LatitudeToY(dblGPSLatitude) + w \ 2
                    If m_MousePoint.X < 0 Then m_MousePoint.X = 0
                    If m_MousePoint.Y < 0 Then m_MousePoint.Y = 0
                    m_StartPoint.X = m_MousePoint.X - l
                    m_StartPoint.Y = m_MousePoint.Y - w
                Else
                    'need to move the grib spot so it is located at the gps location
                    m_MousePoint.X = LongitudeToX(dblGPSLongitude)
                    m_MousePoint.Y = LatitudeToY(dblGPSLatitude)
                End If
            End If
            ' ZoomImage(1) rebuilds the displayed image at the restored zoom without changing it.
            ' SelectRegion fills the border boxes and the size estimate from the restored points.
            pnlMap.AutoScrollPosition = New Point(m_intHscroll, m_intVscroll)
            ZoomImage(1)
            SelectRegion(m_MousePoint.X, m_MousePoint.Y)
        Catch ex As Exception
            Exceptions("MapRegion.ParseParameters: " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the request format from the current GRIB type.
    ''' </summary>
    Public Function GetRequest() As String
        If m_enmGRIBtype = GRIBtype.GRIBtypeArea Then
            Return GetRequestArea()
        Else
            Return GetRequestSpot()
        End If
    End Function
    ''' <summary>
    ''' Builds an area request: 'GFS:' with the south, north, west and east borders in whole
    ''' degrees, then '|' and the resolution pair, '|' and the forecast hour list, '|' and the
    ''' items, and a trailing ' Days=' and ' time='. Example:
    ''' GFS:5S,11N,20W,16E|0.5,0.5|0,6,12,18,24,30,36,42,48|WIND,WAVES,PRMSL Days=2 time=00:00.
    ''' </summary>
    Public Function GetRequestArea() As String
        Dim intTest As Integer
        Dim intl As Integer
        Dim intr As Integer
        Dim intt As Integer
        Dim intb As Integer
        Dim strTempValue As String
        Dim intTimeInterval As Integer
        Dim intTotalTime As Integer
        Dim intTempValue As Integer
        Dim strParam As String
        Dim intN As Integer
        Dim intForecastHours As Integer
        Dim intForecastDays As Integer
        strParam = "GFS:"
        ' Clamps days to 1..7 and hours to 1..24 first, which keeps the Step below above zero and
        ' the hour list non-empty.
        ValidateGribParameters()

        If m_StartPoint.X < m_MousePoint.X Then
            intl = m_StartPoint.X
            intr = m_MousePoint.X
        Else
            intl = m_MousePoint.X
            intr = m_StartPoint.X
        End If

        If m_StartPoint.Y < m_MousePoint.Y Then
            intt = m_StartPoint.Y
            intb = m_MousePoint.Y
        Else
            intt = m_MousePoint.Y
            intb = m_StartPoint.Y
        End If

        ' Get North/South borders
        intTest = YtoLatitude(intb)
        If intTest >= 0 Then
            strParam = strParam & intTest.ToString & "N"
        Else
            strParam = strParam & (-intTest).ToString & "S"
        End If
        intTest = YtoLatitude(intt)
        If intTest >= 0 Then
            strParam = strParam & "," & intTest.ToString & "N"
        Else
            strParam = strParam & "," & (-intTest).ToString & "S"
        End If

        ' Get East/West borders
        intTest = XtoLongitude(intl)
        If intTest >= 0 Then
            strParam = strParam & "," & intTest.ToString & "E"
        Else
            strParam = strParam & "," & (-intTest).ToString & "W"
        End If

        intTest = XtoLongitude(intr)
        If intTest >= 0 Then
            strParam = strParam & "," & intTest.ToString & "E"
        Else
            strParam = strParam & "," & (-intTest).ToString & "W"
        End If

        ' Add resolution information
        strTempValue = updnResolution.Value.ToString.Replace(strDecimalSeparator, ".")
        strParam = strParam & "|" & strTempValue & "," & strTempValue.Replace(strDecimalSeparator, ".")

        ' Add time intervals.  Get the number of days and hours in the forecast
        strParam = strParam & "|"
        ' The combo texts convert implicitly to Integer; ValidateGribParameters above has made
        ' them non-blank.
        intForecastDays = cmbForecastDays.Text        ' in days
        intForecastHours = cmbForecastHours.Text       ' in hours
        intTotalTime = intForecastDays * 24          ' Total forecast hours
        intN = 0
        ' Each day runs the inner loop 24 \ hours + 1 times while intN keeps counting, and only
        ' values up to days*24 are written. For 2 days at 6 hours that is 5 steps a day, so intN
        ' runs from 0 to 54 and 0,6,...,48 (9 values) are kept.
        For intTempValue = 0 To intForecastDays - 1
            For intTimeInterval = 0 To 24 Step intForecastHours
                ' Select the appropriate times
                If intN <= intTotalTime Then strParam = strParam & intN.ToString & ","
                intN = intN + intForecastHours
            Next
        Next
        ' The list always starts with 0 and each value ends in a comma, so there is always one
        ' trailing comma to drop.
        strParam = strParam.Substring(0, strParam.Length - 1) ' remove last comma

        ' Add items to send
        strParam = strParam & "|" & RequestItems()

        strParam = strParam & " Days=" & cmbForecastDays.Text
        strParam = strParam & " time=" & txtTimeOfDay.Text
        Return strParam
    End Function

    ''' <summary>
    ''' Builds a spot request: 'Spot:' with the spot's latitude and longitude in whole degrees, then
    ''' days and hour step, then the items, such as Spot:12N,45W|2,3|WIND,WAVES.
    ''' </summary>
    Public Function GetRequestSpot() As String
        Dim intTest As Integer
        Dim strParam As String
        Dim intForecastHours As Integer
        Dim intForecastDays As Integer

        strParam = "Spot:"
        ValidateGribParameters()


        ' Get North/South position
        intTest = YtoLatitude(m_MousePoint.Y)
        If intTest >= 0 Then
            strParam = strParam & intTest.ToString & "N"
        Else
            strParam = strParam & (-intTest).ToString & "S"
        End If

        ' Get East/West position
        intTest = XtoLongitude(m_MousePoint.X)
        If intTest >= 0 Then
            strParam = strParam & "," & intTest.ToString & "E"
        Else
            strParam = strParam & "," & (-intTest).ToString & "W"
        End If

        ' Add time intervals.  Get the number of days and hours in the forecast
        intForecastDays = cmbForecastDays.Text        ' in days
        intForecastHours = cmbForecastHours.Text       ' in hours
        strParam = strParam & "|" & intForecastDays.ToString & "," & intForecastHours.ToString

        ' Add items to send
        strParam = strParam & "|" & RequestItems()

        Return strParam
    End Function
    ''' <summary>
    ''' Comma list of the checked items in a fixed order (RAIN, WIND, WAVES, PRMSL, HGT500, SFCTMP,
    ''' TMP500, LFTX); empty when nothing is checked.
    ''' </summary>
    Private Function RequestItems() As String
        Dim strParam As String
        strParam = ""
        If chkItemRain.Checked Then strParam = strParam & "RAIN,"
        If chkItemWind.Checked Then strParam = strParam & "WIND,"
        If chkItemWaves.Checked Then strParam = strParam & "WAVES,"
        If chkItemPRMSL.Checked Then strParam = strParam & "PRMSL,"
        If chkItemHGT500.Checked Then strParam = strParam & "HGT500,"
        If chkItemSFCTMP.Checked Then strParam = strParam & "SFCTMP,"
        If chkItemTMP500.Checked Then strParam = strParam & "TMP500,"
        If chkItemLFTX.Checked Then strParam = strParam & "LFTX,"
        If strParam.EndsWith(",") Then strParam = strParam.Substring(0, strParam.Length - 1) ' remove last comma
        Return strParam
    End Function

    ''' <summary>
    ''' Starts a new selection: both corners go to the click point, so the area has zero size until
    ''' the mouse moves. The position boxes show the pixel followed by the formatted position.
    ''' </summary>
    Private Sub pb1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbMapImage.MouseDown
        Dim dblLatitude As Double
        Dim dblLongitude As Double
        dblLatitude = YtoLatitude(e.Y)
        dblLongitude = XtoLongitude(e.X)
        txtLatitude.Text = e.Y.ToString & "/" & FormatPosition(dblLatitude, False)
        txtLongitude.Text = e.X.ToString & "/" & FormatPosition(dblLongitude, True)
        m_StartPoint = New Point(e.X, e.Y)
        m_MousePoint = New Point(m_StartPoint.X, m_StartPoint.Y)
        If m_enmGRIBtype = GRIBtype.GRIBtypeSpot Then pbMapImage.Invalidate()     ' force the spot mark to be displayed
    End Sub

    ''' <summary>
    ''' Shows the position under the cursor on every move. With the left button held, it extends the
    ''' selection through SelectRegion in either GRIB type, unless map dragging is on.
    ''' </summary>
    Private Sub pb1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pbMapImage.MouseMove
        Dim dblLatitude As Double
        Dim dblLongitude As Double
        dblLatitude = YtoLatitude(e.Y)
        dblLongitude = XtoLongitude(e.X)
        txtLatitude.Text = FormatPosition(dblLatitude, False)
        txtLongitude.Text() = FormatPosition(dblLongitude, True)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If m_blnDragMap Then
                DragMap(e.X, e.Y)
                Exit Sub
            End If
            SelectRegion(e.X, e.Y)
        End If
    End Sub
    Private Sub DragMap(ByVal X As Integer, ByVal Y As Integer)
        Dim intHScroll As Integer
        Dim intVScroll As Integer
        intHScroll = m_StartPoint.X - X
        intVScroll = m_StartPoint.Y - Y
        pnlMap.AutoScrollPosition = New Point(intHScroll - pnlMap.AutoScrollPosition.X, intVScroll - pnlMap.AutoScrollPosition.Y)
    End Sub
    Private Sub SelectPosition(ByVal X As Integer, ByVal Y As Integer)
        Select Case m_enmGRIBtype
            Case GRIBtype.GRIBtypeArea : SelectRegion(X, Y)
            Case GRIBtype.GRIBtypeSpot : SelectSpot(X, Y)
        End Select
    End Sub
    Private Sub SelectSpot(ByVal X As Integer, ByVal Y As Integer)
        m_MousePoint.X = X
        m_MousePoint.Y = Y
        pbMapImage.Invalidate()     ' may need to do this.  Not sure yet.
    End Sub
    ''' <summary>
    ''' Moves the second corner to (X, Y), repaints, and fills the four border boxes from the
    ''' normalised corners. The filled txtSelLeft is what ZoomImage, EstimatedFileSize,
    ''' SelectedAreaSize and the Post button test for a selection.
    ''' </summary>
    Private Sub SelectRegion(ByVal X As Integer, ByVal Y As Integer)
        Dim intl As Integer
        Dim intr As Integer
        Dim intt As Integer
        Dim intb As Integer

        m_MousePoint.X = X
        m_MousePoint.Y = Y

        pbMapImage.Invalidate()     ' may need to do this.  Not sure yet.

        If m_StartPoint.X < X Then
            intl = m_StartPoint.X
            intr = X
        Else
            intl = X
            intr = m_StartPoint.X
        End If

        If m_StartPoint.Y < Y Then
            intt = m_StartPoint.Y
            intb = Y
        Else
            intt = Y
            intb = m_StartPoint.Y
        End If
        txtSelLeft.Text = FormatPosition(XtoLongitude(intl), True)
        txtSelRight.Text = FormatPosition(XtoLongitude(intr), True)
        txtSelTop.Text = FormatPosition(YtoLatitude(intt), False)
        txtSelBottom.Text = FormatPosition(YtoLatitude(intb), False)
        ' Refreshes the size estimate, which depends on the area just selected.
        ShowFileSize()
    End Sub
    ''' <summary>
    ''' Draws the overlay in the style of the current GRIB type.
    ''' </summary>
    Private Sub pbMapImage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pbMapImage.Paint
        Select Case m_enmGRIBtype
            Case GRIBtype.GRIBtypeArea : pbMapImage_PaintRegion(sender, e)
            Case GRIBtype.GRIBtypeSpot : pbMapImage_PaintSpot(sender, e)
        End Select
    End Sub
    ''' <summary>
    ''' Draws a copy of the displayed image with the selection filled in translucent blue (alpha 80)
    ''' and the home circle added, then paints that copy over the picture box. The shown image
    ''' itself is never changed, so a moved selection leaves no trace.
    ''' </summary>
    Private Sub pbMapImage_PaintRegion(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Static flag kept across calls; a call that arrives while another is running returns at
        ' once without drawing.
        Static InsidePaint As Boolean = False
        If InsidePaint Then Exit Sub
        InsidePaint = True


        Dim brush As SolidBrush
        Dim intXl As Integer ' currently displayed bitmap region
        Dim intYt As Integer
        Dim intDX As Integer
        Dim intDY As Integer
        Dim tmpBitmap As Bitmap = New Bitmap(pbMapImage.Image)
        Dim g As Graphics = Graphics.FromImage(tmpBitmap)
        brush = New SolidBrush(Color.FromArgb(80, 20, 20, 200))


        ' Normalises the corners to a top-left point with a non-negative width and height.
        If Not m_StartPoint.X > m_MousePoint.X Then
            intXl = m_StartPoint.X
            intDX = m_MousePoint.X - m_StartPoint.X
        Else
            intXl = m_MousePoint.X
            intDX = m_StartPoint.X - m_MousePoint.X
        End If
        If Not m_StartPoint.Y > m_MousePoint.Y Then
            intYt = m_StartPoint.Y
            intDY = m_MousePoint.Y - m_StartPoint.Y
        Else
            intYt = m_MousePoint.Y
            intDY = m_StartPoint.Y - m_MousePoint.Y
        End If
        If intXl < 0 Then intXl = 0
        If intYt < 0 Then intYt = 0
        ' A click without a drag gives zero size, which is drawn as a 10 by 10 box so the point
        ' stays visible.
        If intDX < 1 Then intDX = 10
        If intDY < 1 Then intDY = 10
        g.FillRectangle(brush, intXl, intYt, intDX, intDY)

        'Add GPS location of Home PC (LAT/LON in Globals.vb
        If strGPSLocation <> "" Then
            Dim b As Pen
            Dim r As Pen
            b = New Pen(Color.FromArgb(200, 120, 0, 0), 2)
            r = New Pen(Color.FromArgb(200, 120, 0, 0), 1)
            ' Home circle of intHomeSize pixels centred on the GPS position: size 8 at (500, 300)
            ' is drawn from (496, 296). Positions are clamped at the image's top and left edges.
            intXl = LongitudeToX(dblGPSLongitude)
            intYt = LatitudeToY(dblGPSLatitude)
            If intXl < 0 Then intXl = 0
            If intYt < 0 Then intYt = 0
            If intHomeSize < 1 Then intHomeSize = 1
            Dim hr As New Rectangle(intXl, intYt, intHomeSize, intHomeSize)
            intDX = intXl - intHomeSize / 2
            intDY = intYt - intHomeSize / 2
            If intDX < 0 Then intDX = 0
            If intDY < 0 Then intDY = 0
            g.DrawEllipse(b, intDX, intDY, intHomeSize, intHomeSize)
        End If

        ' Drawing at 0,0 covers the whole image, so the copy replaces what the picture box drew.
        e.Graphics.DrawImage(tmpBitmap, 0, 0)
        tmpBitmap.Dispose()
        tmpBitmap = Nothing
        g.Dispose()
        ' A pending scroll from ZoomImage is applied here, once the resized image has been drawn,
        ' and then cleared.
        If m_blnSetScroll Then
            pnlMap.HorizontalScroll.Value = m_intHscroll
            pnlMap.HorizontalScroll.Value = m_intHscroll
            pnlMap.VerticalScroll.Value = m_intVscroll
            pnlMap.VerticalScroll.Value = m_intVscroll
            pnlMap.AutoScrollPosition = New Point(m_intHscroll, m_intVscroll)
            m_blnSetScroll = False
        End If
        InsidePaint = False
    End Sub

    ''' <summary>
    ''' Works like the region painter but draws a circle of intMarkerSize pixels with cross lines at
    ''' the spot, and the home circle in green-yellow; it has no re-entry guard.
    ''' </summary>
    Private Sub pbMapImage_PaintSpot(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim X As Integer
        Dim Y As Integer
        Dim intXl As Integer ' currently displayed bitmap region
        Dim intYt As Integer
        Dim tmpBitmap As Bitmap = New Bitmap(pbMapImage.Image)
        Dim g As Graphics = Graphics.FromImage(tmpBitmap)

        X = m_MousePoint.X
        Y = m_MousePoint.Y
        Dim pen1 As New Pen(Color.FromArgb(200, 120, 0, 0), 2)
        Dim pen2 As New Pen(Color.FromArgb(200, 120, 0, 0), 1)

        If X < 0 Then X = 0
        If Y < 0 Then Y = 0
        If intMarkerSize < 1 Then intMarkerSize = 1
        Dim r As New Rectangle(X, Y, intMarkerSize, intMarkerSize)
        ' intMarkerSize / 2 is a Double division that rounds back to Integer; with 14, the circle
        ' starts 7 pixels up and left of the spot.
        intXl = X - intMarkerSize / 2
        intYt = Y - intMarkerSize / 2
        If intXl < 0 Then intXl = 0
        If intYt < 0 Then intYt = 0
        g.DrawEllipse(pen1, intXl, intYt, intMarkerSize, intMarkerSize)
        intXl = X + 1 - intMarkerSize / 2
        intYt = X - 1 + intMarkerSize / 2
        If intXl < 0 Then intXl = 0
        If intYt < 0 Then intYt = 0
        g.DrawLine(pen2, intXl, Y, intYt, Y)
        intXl = Y + 1 - intMarkerSize / 2
        intYt = Y - 1 + intMarkerSize / 2
        If intXl < 0 Then intXl = 0
        If intYt < 0 Then intYt = 0
        g.DrawLine(pen2, X, intXl, X, intYt)

        'Add GPS location of Home PC (LAT/LON in Globals.vb
        If strGPSLocation <> "" Then
            pen1 = New Pen(Color.GreenYellow, 2)
            pen2 = New Pen(Color.FromArgb(200, 120, 0, 0), 1)
            X = LongitudeToX(dblGPSLongitude)
            Y = LatitudeToY(dblGPSLatitude)
            If X < 0 Then X = 0
            If Y < 0 Then Y = 0
            If intHomeSize < 1 Then intHomeSize = 1
            Dim hr As New Rectangle(X, Y, intHomeSize, intHomeSize)
            intXl = X - intHomeSize / 2
            intYt = Y - intHomeSize / 2
            If intXl < 0 Then intXl = 0
            If intYt < 0 Then intYt = 0
            g.DrawEllipse(pen1, intXl, intYt, intHomeSize, intHomeSize)
        End If

        e.Graphics.DrawImage(tmpBitmap, 0, 0)
        g.Dispose()
        tmpBitmap.Dispose()
        tmpBitmap = Nothing
        ' Same one-time pending scroll as in the region painter.
        If m_blnSetScroll Then
            pnlMap.HorizontalScroll.Value = m_intHscroll
            pnlMap.VerticalScroll.Value = m_intVscroll
            pnlMap.AutoScrollPosition = New Point(m_intHscroll, m_intVscroll)
            m_blnSetScroll = False
        End If

    End Sub
    ''' <summary>
    ''' 1.33333334 and 0.75 are near inverses, so zooming in and then out returns close to the start
    ''' unless a limit was reached.
    ''' </summary>
    Private Sub btnZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomIn.Click
        ZoomImage(1.33333334)
    End Sub

    Private Sub btnZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomOut.Click
        ZoomImage(0.75)
    End Sub
    ''' <summary>
    ''' Rescales the map by ZoomChange while keeping the geographic point at the panel centre in the
    ''' centre and keeping the selection on the same latitudes and longitudes. Positions are read
    ''' geographically with the old zoom before m_ZoomFactor changes, then turned back into pixels
    ''' with the new one.
    ''' </summary>
    Private Sub ZoomImage(ByVal ZoomChange As Double)
        ' Center the zoom at the center of the viewed image
        Dim dblLongitudeAtCenter As Double = XtoLongitude(pnlMap.Width / 2 + pnlMap.HorizontalScroll.Value)
        Dim dblLatitudeAtCenter As Double = YtoLatitude(pnlMap.Height / 2 + pnlMap.VerticalScroll.Value)

        Dim dblLeftLatitude As Double
        Dim dblLeftLongitude As Double
        Dim dblRightLatitude As Double
        Dim dblRightLongitude As Double
        ' Only an existing selection (border boxes filled) is re-mapped; before one exists, the
        ' points are left as they are.
        If Not txtSelLeft.Text = "" Then
            dblLeftLatitude = YtoLatitude(m_StartPoint.Y)
            dblLeftLongitude = XtoLongitude(m_StartPoint.X)
            dblRightLatitude = YtoLatitude(m_MousePoint.Y)
            dblRightLongitude = XtoLongitude(m_MousePoint.X)
        End If

        ' Limits: from 0.45, zooming out gives 0.3375, which is raised to 0.4, and zooming in
        ' gives 0.6.
        Dim dblCurrentZoom As Double = m_ZoomFactor * ZoomChange
        If dblCurrentZoom > 1.5 Then
            dblCurrentZoom = 1.5
        ElseIf dblCurrentZoom < 0.4 Then
            dblCurrentZoom = 0.4
        End If

        ' Each zoom scales the full-size m_Image; a 2058-pixel-wide map at 0.6 becomes 1235 pixels
        ' wide.
        Dim bmpZoomed As Bitmap = New Bitmap(m_Image, Convert.ToInt32(m_Image.Width * dblCurrentZoom), Convert.ToInt32(m_Image.Height * dblCurrentZoom))
        Dim g As Graphics = Graphics.FromImage(bmpZoomed)
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        pbMapImage.Image = Nothing
        ' The picture box auto-sizes to the new image, which changes the panel's scroll range.
        pbMapImage.Image = bmpZoomed
        m_ZoomFactor = dblCurrentZoom

        ' Whether we zoomed in or out we will maintain the center point on the screen.
        m_intHscroll = LongitudeToX(dblLongitudeAtCenter) - pnlMap.Width / 2
        If m_intHscroll < 0 Then m_intHscroll = 0
        m_intVscroll = LatitudeToY(dblLatitudeAtCenter) - pnlMap.Height / 2
        If m_intVscroll < 0 Then m_intVscroll = 0
        pnlMap.AutoScrollPosition = New Point(m_intHscroll, m_intVscroll)
        ' The scroll is also re-applied on the next paint, after the resized image is in place.
        m_blnSetScroll = True

        If Not txtSelLeft.Text = "" Then
            m_StartPoint.Y = LatitudeToY(dblLeftLatitude)
            m_StartPoint.X = LongitudeToX(dblLeftLongitude)
            m_MousePoint.Y = LatitudeToY(dblRightLatitude)
            m_MousePoint.X = LongitudeToX(dblRightLongitude)
        End If
    End Sub
    ''' <summary>
    ''' Formats a position as three-digit degrees, a degree sign, two-digit minutes and a hemisphere
    ''' letter; negative values give W for a longitude and S for a latitude. Example: -12.5 as a
    ''' longitude gives 012° 30' W.
    ''' </summary>
    Private Function FormatPosition(ByVal dblPosition As Double, ByVal blnLongitude As Boolean) As String
        ' desired format is DDD* MM' C - where DDD is degrees, MM is minutes, C is E/W/N/S
        Dim strTemp As String
        Dim intDegrees As Integer
        Dim dblMinutes As Double
        Dim blnWest As Boolean
        If dblPosition < 0 Then
            blnWest = True
            dblPosition = -dblPosition
        Else
            blnWest = False
        End If
        ' Fix truncates toward zero, and the sign was removed above, so degrees and minutes are
        ' both non-negative.
        intDegrees = Fix(dblPosition)
        dblMinutes = (dblPosition - intDegrees) * 60
        strTemp = Format$(intDegrees, "000") & Chr(176) & " " & Format(dblMinutes, "00") & "'"
        If blnWest Then
            If blnLongitude Then
                strTemp = strTemp & " W"
            Else
                strTemp = strTemp & " S"
            End If
        Else
            If blnLongitude Then
                strTemp = strTemp & " E"
            Else
                strTemp = strTemp & " N"
            End If
        End If
        FormatPosition = strTemp
    End Function

    ''' <summary>
    ''' Reads text split on spaces: degrees, optional numeric minutes, then an optional W or S in
    ''' any case that makes the result negative. '12 30 W' gives -12.5 and '12 W' gives -12; a
    ''' non-numeric second part is tested as the letter.
    ''' </summary>
    Private Function ParsePosition(ByVal strValue As String) As Double
        Dim dblMinutes As Double = 0
        Dim blnWest As Boolean = False
        Dim intN As Integer
        Dim dblPosition As Double
        Dim strParts As String()

        strParts = Split(strValue)
        If strParts.Count < 1 Then Return -999
        dblPosition = Globals.ConvertStringToDouble(strParts(0), "")
        intN = 1
        If strParts.Count > intN Then
            If IsNumeric(strParts(intN)) Then
                dblMinutes = Globals.ConvertStringToDouble(strParts(intN), "")
                intN = intN + 1
            End If
            If strParts.Count > intN Then
                If strParts(intN).ToUpper = "W" Or strParts(intN).ToUpper = "S" Then blnWest = True
            End If
        End If
        dblPosition = dblPosition + dblMinutes / 60
        If blnWest Then dblPosition = -dblPosition
        Return dblPosition
    End Function
    ''' <summary>
    ''' Linear in longitude: degrees times m_MapScaleLongitude plus m_MapPixelLongitude0, all times
    ''' the zoom. At zoom 0.45, longitude 0 gives 463.05, which is returned as 463 because the
    ''' Double is rounded to Integer.
    ''' </summary>
    Private Function LongitudeToX(ByVal Longitude As Double) As Integer ' On the unzoomed image
        Dim X As Double
        X = m_ZoomFactor * (Longitude * m_MapScaleLongitude + m_MapPixelLongitude0)
        If X < 0 Then
            Longitude = 360 - Longitude
            X = m_ZoomFactor * (Longitude * m_MapScaleLongitude + m_MapPixelLongitude0)
        End If
        Return X
    End Function

    ''' <summary>
    ''' Inverse of LongitudeToX; results beyond ±180 are folded back by 360, so positions past the
    ''' map's wrap read as ordinary longitudes.
    ''' </summary>
    Private Function XtoLongitude(ByVal X As Integer) As Double  ' On the unzoomed image
        Dim dblLongitude As Double
        dblLongitude = (X / m_ZoomFactor - m_MapPixelLongitude0) / m_MapScaleLongitude
        If dblLongitude > 180 Then
            dblLongitude = dblLongitude - 360
        ElseIf dblLongitude < -180 Then
            dblLongitude = dblLongitude + 360
        End If
        Return dblLongitude
    End Function

    ''' <summary>
    ''' Mercator projection: the row is m_MapPixelLatitude0 minus asinh(tan(latitude)) times
    ''' m_MapScaleLatitude, all times the zoom, so north is up and rows spread out toward the poles.
    ''' Latitude 0 at zoom 0.45 gives 392.85, returned as 393.
    ''' </summary>
    Private Function LatitudeToY(ByVal Latitude As Double) As Integer ' On the unzoomed image
        Return m_ZoomFactor * (m_MapPixelLatitude0 - ASinh(Tan(DegreesToRadians(Latitude))) * m_MapScaleLatitude)
    End Function

    ''' <summary>
    ''' Inverse of LatitudeToY using latitude = atan(sinh(ordinate)); row 393 at zoom 0.45 comes
    ''' back very close to 0 degrees.
    ''' </summary>
    Private Function YtoLatitude(ByVal Y As Integer) As Double  ' On the unzoomed image
        Return RadiansToDegrees(Atan(Sinh((m_MapPixelLatitude0 - Y / m_ZoomFactor) / m_MapScaleLatitude)))
    End Function

    Private Function ASinh(ByVal dblValue As Double) As Double 'inv hyperbolic sine
        Return Log(dblValue + Sqrt(dblValue * dblValue + 1))
    End Function

    Private Function DegreesToRadians(ByVal degrees As Double) As Double
        Return degrees * PI / 180
    End Function

    Private Function RadiansToDegrees(ByVal radians As Double) As Double
        Return radians * 180 / PI
    End Function
    ''' <summary>
    ''' Closes with OK only when a region exists, judged by the border text that SelectRegion fills;
    ''' ParseParameters also calls SelectRegion during load.
    ''' </summary>
    Private Sub btnPostRequest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPostRequest.Click
        If txtSelLeft.Text = "" Then       ' no data selected, display error message and return
            MessageBox.Show("You must select a region on the map." & vbNewLine & vbNewLine & "To select a region, left click at the start of the area you want to select, then move the mouse while holding the left button down.", "No region selected", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validates first so NumberOfMaps sees usable day and hour counts; the estimate is shown
    ''' rounded to a whole number.
    ''' </summary>
    Private Sub ShowFileSize()
        ValidateGribParameters()
        txtFileSize.Text = CInt(EstimatedFileSize).ToString
    End Sub
    ''' <summary>
    ''' Blank days become 1 and blank hours become 6; days are then held within 1..7 and hours
    ''' within 1..24.
    ''' </summary>
    Private Sub ValidateGribParameters()   ' make sure all parameters are filled in and will be valid values
        cmbForecastDays.Text = cmbForecastDays.Text.Trim
        If cmbForecastDays.Text = "" Then cmbForecastDays.Text = "1"
        Dim intTmp As Integer
        intTmp = cmbForecastDays.Text
        If intTmp < 1 Then cmbForecastDays.Text = "1"
        If intTmp > 7 Then cmbForecastDays.Text = "7"

        cmbForecastHours.Text = cmbForecastHours.Text.Trim
        If cmbForecastHours.Text = "" Then cmbForecastHours.Text = "6"

        intTmp = cmbForecastHours.Text
        If intTmp < 1 Then cmbForecastHours.Text = "1"
        If intTmp > 24 Then cmbForecastHours.Text = "24"
    End Sub
    ''' <summary>
    ''' Product of an item weight, an area factor and a map count. Example: Wind, Waves and PRMSL
    ''' give 1+30+15+15 = 61, and an area factor of 1 gives 61 × 3.974 = 242.4. Nine maps at
    ''' resolution 0.5 give 9 × 1.0805 = 9.72, so the size is 242.4 × 0.0122 × 9.72 ≈ 28.8, shown as
    ''' 29.
    ''' </summary>
    Private Function EstimatedFileSize() As Double   ' Estimates the file size based on number of items selected, forecast length, etc.
        Dim dblSize As Double
        ' A spot always gives 1 and a missing area selection gives 0, before any item is weighed.
        If m_enmGRIBtype = GRIBtype.GRIBtypeSpot Then Return 1
        If txtSelLeft.Text = "" Then Return 0
        Dim dblItemMultiplication As Double = 1 'Item multiplier depending on number of items selected (by estimated file size)
        If chkItemPRMSL.Checked Then dblItemMultiplication = dblItemMultiplication + 15
        If chkItemWind.Checked Then dblItemMultiplication = dblItemMultiplication + 30
        If chkItemHGT500.Checked Then dblItemMultiplication = dblItemMultiplication + 20
        If chkItemSFCTMP.Checked Then dblItemMultiplication = dblItemMultiplication + 15
        If chkItemTMP500.Checked Then dblItemMultiplication = dblItemMultiplication + 15
        If chkItemWaves.Checked Then dblItemMultiplication = dblItemMultiplication + 15
        If chkItemRain.Checked Then dblItemMultiplication = dblItemMultiplication + 12
        Dim dblSelArea As Double = SelectedAreaSize() 'Area multiplier depending on selected map area (by estimated file size)
        Dim dblAreaMultiplication As Double = dblItemMultiplication * (1 + 2.974 * dblSelArea)
        Dim intNumberOfMaps As Double = NumberOfMaps() 'Number of maps depending on forecast length and hours between maps (by number of items sleeced)
        Dim dblResolution As Double = updnResolution.Value
        intNumberOfMaps = intNumberOfMaps * (1.1 - 0.039 * dblResolution)
        dblSize = dblAreaMultiplication * (0.0122 * intNumberOfMaps)
        Return dblSize
    End Function
    ''' <summary>
    ''' Counts forecast times the same way GetRequestArea builds its hour list: 9 for 2 days every 6
    ''' hours and 17 for 2 days every 3 hours. Blank inputs give 0.
    ''' </summary>
    Private Function NumberOfMaps() As Integer       ' Calculate how many forecast maps would be returned from the parameters
        Dim intTotalTime As Integer
        Dim intTimeInterval As Integer
        Dim intTempValue As Integer
        Dim intN As Integer
        Dim intForecastHours As Integer
        Dim intForecastDays As Integer

        If cmbForecastDays.Text.Trim = "" Or cmbForecastHours.Text.trim = "" Then Return 0

        intForecastDays = cmbForecastDays.Text.trim      ' in days
        intForecastHours = cmbForecastHours.Text.trim       ' in hours
        intTotalTime = intForecastDays * 24          ' Total forecast hours
        NumberOfMaps = 0
        intN = 0
        For intTempValue = 0 To intForecastDays - 1
            For intTimeInterval = 0 To 24 Step intForecastHours
                ' Select the appropriate times
                If intN <= intTotalTime Then NumberOfMaps = NumberOfMaps + 1
                intN = intN + intForecastHours
            Next
        Next
    End Function
    ''' <summary>
    ''' Area in units of 20 by 20 degree cells, reduced by the cosine of the mean latitude: a 20° by
    ''' 20° box on the equator gives 1, and the same box centred on 60° gives 0.5.
    ''' </summary>
    Private Function SelectedAreaSize() As Double     ' Get the area of the selected region
        Dim dblLatDif As Double
        Dim dblLongDif As Double
        Dim dblMeanLat As Double
        Dim intL As Integer
        Dim intR As Integer
        Dim intT As Integer
        Dim intB As Integer

        If txtSelLeft.Text = "" Then Return 0  ' nothing is selected

        If m_StartPoint.X < m_MousePoint.X Then
            intL = m_StartPoint.X
            intR = m_MousePoint.X
        Else
            intL = m_MousePoint.X
            intR = m_StartPoint.X
        End If
        If m_StartPoint.Y < m_MousePoint.Y Then
            intT = m_StartPoint.Y
            intB = m_MousePoint.Y
        Else
            intT = m_MousePoint.Y
            intB = m_StartPoint.Y
        End If

        dblLatDif = Abs(YtoLatitude(intT) - YtoLatitude(intB)) / 20
        dblLongDif = Abs(XtoLongitude(intR) - XtoLongitude(intL)) / 20
        ' The sign of the mean latitude does not matter, because cosine gives the same value
        ' either way.
        dblMeanLat = Abs(YtoLatitude(intT) + YtoLatitude(intB)) / 2
        Return dblLatDif * dblLongDif * Cos(DegreesToRadians(dblMeanLat))
    End Function

    Private Sub chkItemWind_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemWind.CheckedChanged
        ShowFileSize()
    End Sub
    Private Sub chkItemWaves_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemWaves.CheckedChanged
        ShowFileSize()
    End Sub
    Private Sub chkItemRain_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemRain.CheckedChanged
        ShowFileSize()
    End Sub
    Private Sub chkItemPRMSL_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemPRMSL.CheckedChanged
        ShowFileSize()
    End Sub

    Private Sub chkItemHGT500_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemHGT500.CheckedChanged
        ShowFileSize()
    End Sub
    Private Sub chkItemSFCTMP_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemSFCTMP.CheckedChanged
        ShowFileSize()
    End Sub
    Private Sub chkItemTMP500_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkItemTMP500.CheckedChanged
        ShowFileSize()
    End Sub


    Private Sub cmbForecastDays_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbForecastDays.SelectedIndexChanged
        ShowFileSize()
    End Sub

    Private Sub cmbForecastHours_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbForecastHours.SelectedIndexChanged
        ShowFileSize()
    End Sub

    Private Sub updnResolution_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updnResolution.ValueChanged
        ShowFileSize()
    End Sub

    ''' <summary>
    ''' Maps the combo text to the GRIB type, stores it in the INI file for the next load, shows or
    ''' hides the area controls and repaints the marker in the new style. Text other than Area or
    ''' Spot keeps the previous type.
    ''' </summary>
    Private Sub cmbGRIBtype_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbGRIBtype.SelectedIndexChanged
        Dim strType As String = cmbGRIBtype.Text
        Select Case strType
            Case Is = "Area"
                m_enmGRIBtype = GRIBtype.GRIBtypeArea
            Case Is = "Spot"
                m_enmGRIBtype = GRIBtype.GRIBtypeSpot
        End Select
        objINIFile.WriteInteger("GRIB", "GRIB type", m_enmGRIBtype)
        EnableGRIBdimensions()
        pbMapImage.Invalidate()
    End Sub

    ''' <summary>
    ''' The border boxes and resolution controls are visible only in Area mode.
    ''' </summary>
    Private Sub EnableGRIBdimensions()
        Dim tf As Boolean = False  ' for spots, dimension section is not displayed
        If m_enmGRIBtype = GRIBtype.GRIBtypeArea Then tf = True

        txtSelBottom.Visible = tf
        txtSelTop.Visible = tf
        txtSelLeft.Visible = tf
        txtSelRight.Visible = tf
        grpSelectedRegionCoordinates.Visible = tf
        grpResolution.Visible = tf
        updnResolution.Visible = tf
        lblResolutionDegrees.Visible = tf
    End Sub

    Private Sub pbMapImage_RegionChanged(sender As Object, e As EventArgs) Handles pbMapImage.RegionChanged

    End Sub
End Class

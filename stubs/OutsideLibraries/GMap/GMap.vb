' Stand-in for the GMap.NET map control (a renderer, not served by any registry). No tiles are
' fetched: the control paints EmptyTileColor, keeps the overlays and markers it is given, draws each
' marker as a coloured dot at its Web-Mercator place around Position at Zoom, and raises
' OnMarkerClick / OnMarkerDoubleClick when a marker is clicked. Providers are plain objects.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace GMap.NET

    Public Structure PointLatLng
        Public Property Lat As Double
        Public Property Lng As Double
        Public Sub New(dblLat As Double, dblLng As Double)
            Lat = dblLat
            Lng = dblLng
        End Sub
    End Structure

    Public Enum AccessMode
        ServerOnly
        ServerAndCache
        CacheOnly
    End Enum

    Public Enum MouseWheelZoomType
        MousePositionAndCenter
        MousePositionWithoutCenter
        ViewCenter
    End Enum

    Public Class GMaps
        Public Shared ReadOnly Property Instance As New GMaps()
        Public Property Mode As AccessMode = AccessMode.ServerAndCache
    End Class

End Namespace

Namespace GMap.NET.MapProviders

    Public Class GMapProvider
    End Class

    Public Class ArcGIS_Imagery_World_2D_MapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New ArcGIS_Imagery_World_2D_MapProvider()
    End Class

    Public Class ArcGIS_World_Physical_MapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New ArcGIS_World_Physical_MapProvider()
    End Class

    Public Class ArcGIS_World_Shaded_Relief_MapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New ArcGIS_World_Shaded_Relief_MapProvider()
    End Class

    Public Class ArcGIS_World_Street_MapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New ArcGIS_World_Street_MapProvider()
    End Class

    Public Class ArcGIS_World_Terrain_Base_MapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New ArcGIS_World_Terrain_Base_MapProvider()
    End Class

    Public Class ArcGIS_World_Topo_MapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New ArcGIS_World_Topo_MapProvider()
    End Class

    Public Class BingMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New BingMapProvider()
    End Class

    Public Class BingHybridMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New BingHybridMapProvider()
    End Class

    Public Class BingSatelliteMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New BingSatelliteMapProvider()
    End Class

    Public Class GoogleMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New GoogleMapProvider()
    End Class

    Public Class GoogleHybridMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New GoogleHybridMapProvider()
    End Class

    Public Class GoogleSatelliteMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New GoogleSatelliteMapProvider()
    End Class

    Public Class GoogleTerrainMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New GoogleTerrainMapProvider()
    End Class

    Public Class OpenCycleMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New OpenCycleMapProvider()
    End Class

    Public Class OpenCycleTransportMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New OpenCycleTransportMapProvider()
    End Class

    Public Class OpenStreetMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New OpenStreetMapProvider()
    End Class

    Public Class WikiMapiaMapProvider : Inherits GMapProvider
        Public Shared ReadOnly Property Instance As New WikiMapiaMapProvider()
    End Class

End Namespace

Namespace GMap.NET.WindowsForms

    Public Enum HelperLineOptions
        DontShow
        ShowAlways
        ShowOnModifierKey
    End Enum

    Public Enum ScaleModes
        [Integer]
        ScaleDown
        ScaleUp
        Dynamic
    End Enum

    Public Delegate Sub MarkerClick(item As GMapMarker, e As MouseEventArgs)

    Public Class GMapToolTip
        Public Property Fill As Brush = Brushes.White
        Public Property Foreground As Brush = Brushes.Black
        Public Property Stroke As Pen = Pens.Black
        Public Property TextPadding As Size = New Size(10, 10)
    End Class

    Public MustInherit Class GMapMarker
        Public Property Position As PointLatLng
        Public Property Tag As Object
        Public Property ToolTipText As String = ""
        Public Property ToolTip As New GMapToolTip()
        Protected Sub New(objPosition As PointLatLng)
            Position = objPosition
        End Sub
        Friend MustOverride ReadOnly Property DotColor As Color
    End Class

    Public Class GMapOverlay
        Public ReadOnly Property Id As String
        Public ReadOnly Property Markers As New ObservableCollection(Of GMapMarker)
        Friend objControl As GMapControl
        Public Sub New(strId As String)
            Id = strId
            AddHandler Markers.CollectionChanged, Sub() If objControl IsNot Nothing Then objControl.Invalidate()
        End Sub
    End Class

    Public Class GMapControl
        Inherits UserControl

        Private dblZoom As Double = 2
        Private objPosition As PointLatLng
        Private objTip As New System.Windows.Forms.ToolTip()
        Private objTipMarker As GMapMarker

        Public Event OnMarkerClick As MarkerClick
        Public Event OnMarkerDoubleClick As MarkerClick

        Public ReadOnly Property Overlays As New ObservableCollection(Of GMapOverlay)
        Public Property MapProvider As MapProviders.GMapProvider
        Public Property CacheLocation As String = ""
        Public Property ShowCenter As Boolean = True
        Public Property Bearing As Single
        Public Property CanDragMap As Boolean = True
        Public Property EmptyTileColor As Color = Color.Navy
        Public Property GrayScaleMode As Boolean
        Public Property HelperLineOption As HelperLineOptions
        Public Property LevelsKeepInMemory As Integer = 5
        Public Property MarkersEnabled As Boolean = True
        Public Property MaxZoom As Integer = 17
        Public Property MinZoom As Integer = 2
        Public Property MouseWheelZoomEnabled As Boolean = True
        Public Property MouseWheelZoomType As MouseWheelZoomType
        Public Property NegativeMode As Boolean
        Public Property PolygonsEnabled As Boolean = True
        Public Property RetryLoadTile As Integer
        Public Property RoutesEnabled As Boolean = True
        Public Property ScaleMode As ScaleModes
        Public Property SelectedAreaFillColor As Color
        Public Property ShowTileGridLines As Boolean

        Public Sub New()
            DoubleBuffered = True
            AddHandler Overlays.CollectionChanged, Sub()
                                                       For Each objOverlay As GMapOverlay In Overlays
                                                           objOverlay.objControl = Me
                                                       Next
                                                       Invalidate()
                                                   End Sub
        End Sub

        ' Kept between MinZoom and MaxZoom.
        Public Property Zoom As Double
            Get
                Return dblZoom
            End Get
            Set(value As Double)
                dblZoom = Math.Max(MinZoom, Math.Min(MaxZoom, value))
                Invalidate()
            End Set
        End Property

        Public Property Position As PointLatLng
            Get
                Return objPosition
            End Get
            Set(value As PointLatLng)
                objPosition = value
                Invalidate()
            End Set
        End Property

        ' Web-Mercator world pixel of a point at the current zoom (256-pixel tiles).
        Private Function WorldPixel(objPoint As PointLatLng) As PointF
            Dim dblSize As Double = 256 * Math.Pow(2, dblZoom)
            Dim dblSin As Double = Math.Sin(Math.Max(-85.05, Math.Min(85.05, objPoint.Lat)) * Math.PI / 180)
            Dim dblX As Double = (objPoint.Lng + 180) / 360 * dblSize
            Dim dblY As Double = (0.5 - Math.Log((1 + dblSin) / (1 - dblSin)) / (4 * Math.PI)) * dblSize
            Return New PointF(CSng(dblX), CSng(dblY))
        End Function

        Private Function ScreenPoint(objMarker As GMapMarker) As PointF
            Dim objCentre As PointF = WorldPixel(objPosition)
            Dim objPoint As PointF = WorldPixel(objMarker.Position)
            Return New PointF(objPoint.X - objCentre.X + Width / 2.0F, objPoint.Y - objCentre.Y + Height / 2.0F)
        End Function

        Private Function MarkerAt(objLocation As Point) As GMapMarker
            Dim objFound As GMapMarker = Nothing
            For Each objOverlay As GMapOverlay In Overlays
                For Each objMarker As GMapMarker In objOverlay.Markers
                    Dim objPoint As PointF = ScreenPoint(objMarker)
                    If Math.Abs(objPoint.X - objLocation.X) <= 6 And Math.Abs(objPoint.Y - objLocation.Y) <= 6 Then objFound = objMarker
                Next
            Next
            Return objFound
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(EmptyTileColor)
            If ShowCenter Then e.Graphics.DrawEllipse(Pens.Red, Width \ 2 - 3, Height \ 2 - 3, 6, 6)
            If Not MarkersEnabled Then Exit Sub
            For Each objOverlay As GMapOverlay In Overlays
                For Each objMarker As GMapMarker In objOverlay.Markers
                    Dim objPoint As PointF = ScreenPoint(objMarker)
                    Using objBrush As New SolidBrush(objMarker.DotColor)
                        e.Graphics.FillEllipse(objBrush, objPoint.X - 5, objPoint.Y - 5, 10, 10)
                    End Using
                    e.Graphics.DrawEllipse(Pens.Black, objPoint.X - 5, objPoint.Y - 5, 10, 10)
                Next
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim objMarker As GMapMarker = MarkerAt(e.Location)
            If objMarker IsNot Nothing Then RaiseEvent OnMarkerClick(objMarker, e)
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim objMarker As GMapMarker = MarkerAt(e.Location)
            If objMarker IsNot Nothing Then RaiseEvent OnMarkerDoubleClick(objMarker, e)
        End Sub

        ' Shows the marker's ToolTipText while the mouse is over it.
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim objMarker As GMapMarker = MarkerAt(e.Location)
            If objMarker Is objTipMarker Then Exit Sub
            objTipMarker = objMarker
            If objMarker Is Nothing Then
                objTip.Hide(Me)
            Else
                objTip.Show(objMarker.ToolTipText, Me, e.X + 8, e.Y + 8)
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If MouseWheelZoomEnabled Then Zoom = dblZoom + Math.Sign(e.Delta)
        End Sub

    End Class

End Namespace

Namespace GMap.NET.WindowsForms.Markers

    Public Enum GMarkerGoogleType
        none = 0
        arrow
        blue
        blue_small
        blue_dot
        brown_small
        gray_small
        green
        green_small
        green_big_go
        yellow
        yellow_small
        yellow_big_pause
        red
        red_small
        red_big_stop
        black_small
        orange
        orange_small
        purple
        purple_small
        white_small
    End Enum

    Public Class GMarkerGoogle
        Inherits GMapMarker

        Public ReadOnly Property Type As GMarkerGoogleType

        Public Sub New(objPosition As PointLatLng, enmType As GMarkerGoogleType)
            MyBase.New(objPosition)
            Type = enmType
        End Sub

        ' The colour named at the start of the type; an arrow is drawn in dark red.
        Friend Overrides ReadOnly Property DotColor As Color
            Get
                Dim strName As String = Type.ToString().Split("_"c)(0)
                If strName = "arrow" Or strName = "none" Then Return Color.DarkRed
                Return Color.FromName(strName)
            End Get
        End Property

    End Class

End Namespace

' Plain data holders for map display. MarkerState pairs a visibility flag with a pin colour.
' FilterItem is one column/operator/value test with its colour. FilterSet groups named items with
' default, multi and home colours, match options and a date window.
Imports System.Windows.Forms
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET
Imports GMap.NET.WindowsForms.ToolTips
Imports GMap.NET.MapProviders.GoogleMapProvider


Public Class MarkerState
    Public blnShowMarker As Boolean = False
    Public objPinColor As PinColorClass = Nothing
End Class

Public Class FilterItem
    Public strColumnName As String
    Public strSelectOperator As String
    Public strSelectValue As String
    Public strColor As String
End Class

Public Class FilterSet
    Public strFilterName As String
    Public lstFilterItems As New List(Of FilterItem)
    Public strDefaultColor As String
    Public strMultiColor As String
    Public strHomeColor As String
    Public blnShowAllPoints As Boolean
    Public blnFilterTextFields As Boolean
    Public blnMustMatchAll As Boolean
    Public enmDateLimit As FormMapRangeType = FormMapRangeType.None
    ''' <summary>
    ''' Both date bounds start at the time the FilterSet is created, with both limits switched on.
    ''' </summary>
    Public dttStartDateMap As Date = Date.Now
    Public dttEndDateMap As Date = Date.Now
    Public blnLimitStartDateMap As Boolean = True
    Public blnLimitEndDateMap As Boolean = True
    Public intDisplayHours As Integer = 0
End Class

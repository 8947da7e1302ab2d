Option Compare Text
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers

''' <summary>
''' Shows the records of a form set on a GMap map, one pin per record that the map filters select,
''' in the filter's colour, with sender, time and subject as tool tip. For a single message the map
''' is centred on it, otherwise on our own position.
''' </summary>
Public Class FormDataGMap
    Inherits Form

    Private ReadOnly objFormSet As FormSet
    Private ReadOnly blnSingleMessage As Boolean

    Friend WithEvents map As New GMapControl With {.Dock = DockStyle.Fill}

    Public Sub New(objFormSetArg As FormSet, blnSingleMessageArg As Boolean)
        objFormSet = objFormSetArg
        blnSingleMessage = blnSingleMessageArg
        Me.Text = objFormSet.strFormName
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(800, 500)
        Me.Controls.Add(map)
    End Sub

    Private Sub FormDataGMap_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        map.MapProvider = GetMapProvider(strMapProvider)
        GMaps.Instance.Mode = AccessMode.ServerAndCache
        map.CacheLocation = strExecutionDirectory & "MapCache"
        map.Zoom = If(blnSingleMessage, 8, 4)

        Dim objCenter As LatitudeLongitude = GetOurPosition()
        map.Position = New PointLatLng(objCenter.dblLatitude, objCenter.dblLongitude)

        Dim objOverlay As New GMapOverlay("records")
        map.Overlays.Add(objOverlay)
        SyncLock objFormDataLock
            For Each objRecord As FormRecord In objFormSet.lstRecords
                Dim objMarkerState As MarkerState = objFormData.CheckFormDataSelected(objRecord, objFormSet)
                If Not objMarkerState.blnShowMarker OrElse objMarkerState.objPinColor Is Nothing Then Continue For
                Dim objMarker As New GMarkerGoogle(New PointLatLng(objRecord.dblLatitude, objRecord.dblLongitude), objMarkerState.objPinColor.objSmallPin)
                objMarker.Tag = objRecord.strMessageId
                objMarker.ToolTipText = objRecord.strSender & vbCrLf & FormatDate(objRecord.dttDate) & vbCrLf & objRecord.strSubject
                objOverlay.Markers.Add(objMarker)
                If blnSingleMessage Then map.Position = objMarker.Position
            Next objRecord
        End SyncLock
    End Sub

End Class

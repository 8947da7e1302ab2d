Option Compare Text

''' <summary>
''' The map without Internet: the records of a form set that the map filters select are drawn on a
''' plain latitude/longitude grid (equirectangular, 10-degree lines) in their filter colour, with
''' the sender beside each point. Our own position is a black cross.
''' </summary>
Public Class FormDataMap
    Inherits Form

    Private ReadOnly objFormSet As FormSet

    Friend WithEvents pnlMap As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.LightCyan}

    Public Sub New(objFormSetArg As FormSet)
        objFormSet = objFormSetArg
        Me.Text = objFormSet.strFormName
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(900, 450)
        Me.Controls.Add(pnlMap)
    End Sub

    Private Function MapPoint(dblLatitude As Double, dblLongitude As Double) As PointF
        Return New PointF(CSng((dblLongitude + 180) / 360 * pnlMap.ClientSize.Width), CSng((90 - dblLatitude) / 180 * pnlMap.ClientSize.Height))
    End Function

    Private Sub pnlMap_Paint(sender As Object, e As PaintEventArgs) Handles pnlMap.Paint
        For intDegrees As Integer = -180 To 180 Step 10
            e.Graphics.DrawLine(Pens.LightGray, MapPoint(90, intDegrees), MapPoint(-90, intDegrees))
            If Math.Abs(intDegrees) <= 90 Then e.Graphics.DrawLine(Pens.LightGray, MapPoint(intDegrees, -180), MapPoint(intDegrees, 180))
        Next intDegrees
        e.Graphics.DrawLine(Pens.Gray, MapPoint(0, -180), MapPoint(0, 180))
        e.Graphics.DrawLine(Pens.Gray, MapPoint(90, 0), MapPoint(-90, 0))

        SyncLock objFormDataLock
            For Each objRecord As FormRecord In objFormSet.lstRecords
                Dim objMarkerState As MarkerState = objFormData.CheckFormDataSelected(objRecord, objFormSet)
                If Not objMarkerState.blnShowMarker Then Continue For
                Dim objPoint As PointF = MapPoint(objRecord.dblLatitude, objRecord.dblLongitude)
                Dim clrPin As Color = If(objMarkerState.objPinColor Is Nothing, Color.Blue, objMarkerState.objPinColor.enmColor)
                Using objBrush As New SolidBrush(clrPin)
                    e.Graphics.FillEllipse(objBrush, objPoint.X - 4, objPoint.Y - 4, 8, 8)
                End Using
                e.Graphics.DrawEllipse(Pens.Black, objPoint.X - 4, objPoint.Y - 4, 8, 8)
                e.Graphics.DrawString(objRecord.strSender, Me.Font, Brushes.Black, objPoint.X + 6, objPoint.Y - 6)
            Next objRecord
        End SyncLock

        Dim objOurPosition As LatitudeLongitude = GetOurPosition()
        Dim objOurPoint As PointF = MapPoint(objOurPosition.dblLatitude, objOurPosition.dblLongitude)
        e.Graphics.DrawLine(Pens.Black, objOurPoint.X - 6, objOurPoint.Y, objOurPoint.X + 6, objOurPoint.Y)
        e.Graphics.DrawLine(Pens.Black, objOurPoint.X, objOurPoint.Y - 6, objOurPoint.X, objOurPoint.Y + 6)
    End Sub

    Private Sub pnlMap_Resize(sender As Object, e As EventArgs) Handles pnlMap.Resize
        pnlMap.Invalidate()
    End Sub

End Class

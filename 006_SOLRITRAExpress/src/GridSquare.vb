' A form for choosing the station's grid square. The user types latitude and longitude as whole
' degrees plus decimal minutes and picks hemisphere buttons, and Calculate turns them into a grid
' square shown in a label. Accept validates the label text and stores it in the shared
' strMyGridSquare. Load pre-fills the label from that value, and the GPS button fills the entry
' fields from the shared GPS position. After using GPS, Calculate must still be pressed.
Option Compare Text

Public Class GridSquare

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click

        Dim strGridSquare As String = lblGridSquare.Text.Trim.ToUpper
        ' The code treats an empty message as success and any other text as the reason to show the
        ' user.
        Dim strStatusMessage As String = ValidateGridSquare(strGridSquare)
        If strStatusMessage = "" Then
            ' This shared value is what GridSquare_Load displays the next time the form opens.
            strMyGridSquare = strGridSquare
            Me.Close()
        Else
            MsgBox(strStatusMessage, MsgBoxStyle.Information)
        End If


    End Sub


    Private Sub btnCalculate_Click(sender As Object, e As EventArgs) Handles btnCalculate.Click

        Try

            Dim intLatDegrees, intLonDegrees As Integer
            Dim dblLatMinutes, dblLonMinutes As Double
            Dim dblLatitude, dblLongitude As Double

            ' The implicit text-to-Integer conversion throws on non-numeric input, and the Catch
            ' below handles that. The upper bound is 89 because minutes are added on top of it.
            intLatDegrees = txtLatitudeDegrees.Text.Trim
            If intLatDegrees < 0 Or intLatDegrees > 89 Then
                MsgBox("Latitude degrees must be between 0 and 89.", MsgBoxStyle.Information)
                txtLatitudeDegrees.Focus()
                Exit Sub
            End If

            ' Commas become periods so that minutes typed with a decimal comma still parse. The
            ' range check is half-open, so 59.99 is accepted and 60 is rejected.
            dblLatMinutes = ConvertStringToDouble(txtLatitudeMinutes.Text.Trim.Replace(",", "."), "CalculateGridsquare 1")
            If dblLatMinutes < 0.0 Or dblLatMinutes >= 60.0 Then
                MsgBox("Latitude minutes must be between 0 and 59.", MsgBoxStyle.Information)
                txtLatitudeMinutes.Focus()
                Exit Sub
            End If

            ' For example, 45 degrees and 30 minutes gives 45.5, and South makes it -45.5.
            dblLatitude = ConvertIntToDouble(intLatDegrees) + dblLatMinutes / 60

            If rdoSouth.Checked Then
                dblLatitude = -dblLatitude
            End If

            intLonDegrees = txtLongitudeDegrees.Text.Trim
            If intLonDegrees < 0 Or intLonDegrees > 179 Then
                MsgBox("Longitude degrees must be between 0 and 179.", MsgBoxStyle.Information)
                txtLongitudeDegrees.Focus()
                Exit Sub
            End If

            dblLonMinutes = ConvertStringToDouble(txtLongitudeMinutes.Text.Trim.Replace(",", "."), "CalculateGridsquare 2")
            If dblLonMinutes < 0.0 Or dblLonMinutes >= 60.0 Then
                MsgBox("Longitude minutes must be between 0 and 59.", MsgBoxStyle.Information)
                txtLongitudeMinutes.Focus()
                Exit Sub
            End If

            dblLongitude = ConvertIntToDouble(intLonDegrees) + dblLonMinutes / 60

            If rdoWest.Checked Then
                dblLongitude = -dblLongitude
            End If

            Dim strGridSquare = LatitudeLongitudeToGridSquare(dblLatitude, dblLongitude)
            ' A leading "*" in the result marks a failure, and the rest of the string is the
            ' message.
            If strGridSquare(0) = "*" Then
                MsgBox("Error computing grid square: " & strGridSquare.Substring(1))
            Else
                lblGridSquare.Text = strGridSquare
            End If

        Catch
            ' This catches any conversion exception from the entry fields above.
            MsgBox("Unable to create a grid square. Check entries and try again.", MsgBoxStyle.Information)
            txtLatitudeDegrees.Focus()
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub GridSquare_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Only a stored value that passes validation is copied to the label, so an invalid one
        ' leaves the label unchanged.
        Dim strStatusMessage As String = ValidateGridSquare(strMyGridSquare)

        If strStatusMessage = "" Then
            lblGridSquare.Text = strMyGridSquare
        End If

        btnUseGPSPosition.Enabled = blnGPSPositionValid


    End Sub

    Private Sub btnUseGPSPosition_Click(sender As Object, e As EventArgs) Handles btnUseGPSPosition.Click

        ' The sign selects the hemisphere button, and the absolute value is split into degrees and
        ' minutes.
        Dim dblLongitude As Double = dblGPSLongitude
        If dblLongitude >= 0 Then
            rdoEast.Checked = True
            rdoWest.Checked = False
        Else
            dblLongitude = -dblLongitude
            rdoEast.Checked = False
            rdoWest.Checked = True
        End If

        Dim dblLatitude As Double = dblGPSLatitude
        If dblLatitude >= 0 Then
            rdoNorth.Checked = True
            rdoSouth.Checked = False
        Else
            dblLatitude = -dblLatitude
            rdoNorth.Checked = False
            rdoSouth.Checked = True
        End If

        ' The small offset lets a value just below a whole degree from floating-point error count
        ' as that degree. For example, 12.5 becomes 12 degrees and "30.00" minutes.
        Dim intDegrees As Integer = Int(dblLongitude + 0.00001)
        Dim dblMinutes As Double = (dblLongitude - intDegrees) * 60
        txtLongitudeDegrees.Text = intDegrees.ToString
        txtLongitudeMinutes.Text = ConvertDoubleToString(dblMinutes, "00.00")

        intDegrees = Int(dblLatitude + 0.00001)
        dblMinutes = (dblLatitude - intDegrees) * 60
        txtLatitudeDegrees.Text = intDegrees.ToString
        txtLatitudeMinutes.Text = ConvertDoubleToString(dblMinutes, "00.00")


    End Sub

End Class

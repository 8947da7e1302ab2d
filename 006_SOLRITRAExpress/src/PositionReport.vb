' Runs a dialog for composing and posting a position report, with optional marine weather fields,
' and for choosing the GPS source that feeds it. Load fills the controls from the INI file and
' shared globals, then opens the GPS, and tmrUpdate keeps the GPS fields in step with the shared
' fix state. GetLatitude and GetLongitude turn free-form coordinates into DD-MM.mm plus a
' hemisphere letter; any result that starts with "*" is an error message instead. btnPost_Click
' builds the report body, stores it as an outbound message and closes the form. blnEnableOpen
' controls both reopening the GPS on setting changes and saving settings on close, and Option
' Compare Text makes every = string comparison below case-insensitive.
Option Compare Text
Option Explicit On

Imports System.IO.Ports
Imports System.Text
Imports System.Text.RegularExpressions
Imports TortatraInterop

Friend Class PositionReport

    ''' <summary>
    ''' Timestamp text of the last posted report, shown in lblLastReport. Only btnPost_Click sets
    ''' it, because Load reads the saved value into a local of the same name.
    ''' </summary>
    Private strLastReport As String


    ''' <summary>
    ''' Base form width, set in Load to the GPS group width plus 40. Resize and btnWeather_Click
    ''' widen the form relative to this value when the weather panel is shown.
    ''' </summary>
    Private intWidth As Integer
    Private intHeight As Integer

    ''' <summary>
    ''' First character of the culture's decimal separator, for example "," under many European
    ''' cultures. GetLatitude and GetLongitude swap it for "." so the regexes can see decimals, then
    ''' swap back so numeric parsing follows the culture.
    ''' </summary>
    Private chrDecimalSeparator As Char

    ''' <summary>
    ''' Stays False while Load sets the combos, so change events do not open the GPS early. It
    ''' becomes True at the end of Load, and btnPost_Click sets it False again so that FormClosing
    ''' skips SaveParameters.
    ''' </summary>
    Private blnEnableOpen As Boolean = False

    Private Sub PositionReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Find the decimal separator

        Dim strDecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' Indexing (0) keeps a Char, which the Replace calls in the coordinate parsers need.
        chrDecimalSeparator = strDecimalSeparator(0)

        ' Initialize the form

        chkUsePositionReportLocation.Checked = blnUsePositionReportLocation

        btnWeather.Enabled = True

        ' Set up GPS selections

        txtIPaddress.Text = strGPSIPaddress
        txtIPport.Text = strGPSIPport

        ' "None" goes first and "TCP/IP" last, with the real ports between them. EnableFields and
        ' OpenConnection branch on these two literal entries.
        cmbGPSSerialPort.Items.Add("None")

        Dim arrstrSerialPorts As String() = SerialPort.GetPortNames()

        If arrstrSerialPorts.Length > 0 Then
            For Each strPort As String In arrstrSerialPorts
                cmbGPSSerialPort.Items.Add(CleanSerialPort(strPort))
            Next
        End If

        cmbGPSSerialPort.Items.Add("TCP/IP")

        With cmbGPSBaud.Items
            .Add("1200")
            .Add("2400")
            .Add("4800")
            .Add("9600")
            .Add("19200")
            .Add("38400")
        End With

        ' If this selects a list item, SelectedIndexChanged runs ParametersChanged. That clears
        ' the shared fix flag but does not open the GPS, because blnEnableOpen is still False
        ' here.
        cmbGPSSerialPort.Text = strGPSSerialPort
        cmbGPSBaud.Text = strGPSBaud


        ' Sets which connection fields can be edited, based on the restored port choice.
        EnableFields()

        chkUpdateGridSquareFromGPS.Checked = blnUpdateGridSquareFromGPS

        Dim strLastReport As String = objINIFile.GetString("Position Report", "Last Report",
                                                           "0000/00/00 00:00")

        ' The report time always starts at the current timestamp, not at the saved last-report
        ' time.
        txtDateTime.Text = TimestampEx()
        txtLatitude.Text = objINIFile.GetString("Position Report", "Latitude", "00-00.00N")
        txtLongitude.Text = objINIFile.GetString("Position Report", "Longitude", "000-00.00E")
        txtSpeed.Text = objINIFile.GetString("Position Report", "Speed", "0.0")
        txtCourse.Text = objINIFile.GetString("Position Report", "Course", "000")
        txtComment.Text = objINIFile.GetString("Position Report", "Comment", "")
        txtMGRS.Text = objINIFile.GetString("Position Report", "MGRS", "")

        lblLastReport.Text = "Your last position report was posted at " & strLastReport & " UTC"

        Me.intWidth = Me.grpGPSSerialPort.Width + 40

        Me.Width = Me.intWidth


        ' Both fields go through GetLatitude/GetLongitude to normalise the text, then ParseLatLong
        ' turns it into decimal degrees. The 80S to 84N window below is the latitude band that the
        ' UTM-based MGRS grid covers.
        Dim dblLatitude As Double = ParseLatLong(GetLatitude(txtLatitude.Text))
        Dim dblLongitude As Double = ParseLatLong(GetLongitude(txtLongitude.Text))

        If dblLatitude > -80 And dblLatitude < 84 And dblLongitude >= -180 And dblLongitude <= 180 Then
            txtMGRS.Text = objSELSALORInterop.LatitudeLongitudeToMGRS(dblLatitude, dblLongitude)
        End If

        ' A valid fix is left for UpdateFields to display. Without a fix, the status shows the
        ' time of the last good fix if one was ever recorded, and with "None" the status is blank.
        If Not strGPSSerialPort = "None" Then
            ' Use the GPS position on the dialog if it is valid
            If blnGPSPositionValid = False Then
                ' The GPS position is not valid, so show when the last valid GPS fix was received
                If dttLastGPSFix <> System.DateTime.MinValue Then
                    lblStatus.Text = "Searching for Satellites - Last good GPS fix at " & strGPSFix & " UTC"
                Else
                    lblStatus.Text = "Searching for Satellites..."
                End If
            End If
        Else
            lblStatus.Text = ""
        End If

        ' Fills the GPS fields at once instead of waiting for the first timer tick.
        UpdateFields()

        ' Set only now, after every control holds its final value, so later port or baud changes
        ' reopen the GPS.
        blnEnableOpen = True

        ' Called without force; only btnOpenConnection_Click passes True.
        OpenConnection()
    End Sub

    ''' <summary>
    ''' The baud list is enabled only for a serial port, and the IP fields only for "TCP/IP".
    ''' "None", matched in any letter case, leaves all three disabled.
    ''' </summary>
    Private Sub EnableFields()
        Dim strSerialPort As String = cmbGPSSerialPort.Text.Trim

        cmbGPSBaud.Enabled = False
        txtIPaddress.Enabled = False
        txtIPport.Enabled = False

        If strSerialPort = "TCP/IP" Then
            txtIPaddress.Enabled = True
            txtIPport.Enabled = True
        ElseIf Not strSerialPort = "None" Then
            cmbGPSBaud.Enabled = True
        End If
    End Sub


    Private Sub PositionReport_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' The timer simply repeats UpdateFields, so the GPS fields follow the shared globals while the
    ''' dialog is open.
    ''' </summary>
    Private Sub tmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        ' Update the GPS status

        Me.UpdateFields()

    End Sub

    ''' <summary>
    ''' Copies the shared GPS state into the read-only GPS fields. With a valid fix, speed shows
    ''' with "." decimals and course is padded to three digits, so 7 becomes "007". Without a fix,
    ''' both labels show strGPSStatus and the fields are cleared, so btnCopyGPSData would copy
    ''' blanks.
    ''' </summary>
    Private Sub UpdateFields()

        ' Use the GPS position on the dialog if it is valid

        If blnGPSPositionValid = True Then
            ' The GPS position is valid, so update the position, speed, and course with the GPS information
            If dttLastGPSFix <> System.DateTime.MinValue Then
                lblStatus.Text = strGPSStatus
            End If

            lblGPRMC.Text = strGPRMC

            txtGPSLatitude.Text = FormatLatitude(dblGPSLatitude)
            txtGPSLongitude.Text = FormatLongitude(dblGPSLongitude)
            txtGPSSpeed.Text = ConvertDoubleToString(dblGPSSpeed, "0.00").Replace(strDecimalSeparator, ".")

            txtGPSCourse.Text = Format(intGPSCourse, "000")

            txtGridSquare.Text = strMyGridSquare

        Else
            ' The GPS position is not valid, so clear the position, speed, and course
            lblStatus.Text = strGPSStatus

            lblGPRMC.Text = strGPSStatus


            txtGPSLatitude.Text = ""
            txtGPSLongitude.Text = ""
            txtGPSSpeed.Text = ""
            txtGPSCourse.Text = ""

        End If
    End Sub

    ''' <summary>
    ''' The sign picks the hemisphere, and the whole degrees and the fractional part times 60 form
    ''' the minutes. For example, -33.5 becomes 33.5 S, then degrees 33 and minutes 30, giving
    ''' "33-30.00S".
    ''' </summary>
    Private Function FormatLatitude(dblLatitude As Double) As String
        Dim strNorthSouth As String = "N"
        Dim intDegrees As Integer
        Dim dblMinutes As Double

        If dblLatitude < 0 Then
            dblLatitude = -dblLatitude
            strNorthSouth = "S"
        Else
            strNorthSouth = "N"

        End If

        ' Int returns a Double here, which is stored into the Integer.
        intDegrees = Int(dblLatitude + 0.00001) ' Add a small amount to the value to prevent roundoff error
        dblMinutes = (dblLatitude - intDegrees) * 60

        ' The final Replace forces "." into the minutes whatever the culture, matching the form
        ' GetLatitude produces.
        Return (Format(intDegrees, "00") & "-" & ConvertDoubleToString(dblMinutes, "00.00") & strNorthSouth).Replace(strDecimalSeparator, ".")
    End Function

    ''' <summary>
    ''' Works like FormatLatitude but pads degrees to three digits. For example, -122.25 becomes
    ''' degrees 122 and minutes 15, giving "122-15.00W".
    ''' </summary>
    Private Function FormatLongitude(dblLongitude As Double) As String
        Dim strEastWest As String = "E"
        Dim intDegrees As Integer
        Dim dblMinutes As Double

        If dblLongitude < 0 Then
            dblLongitude = -dblLongitude
            strEastWest = "W"
        Else
            strEastWest = "E"

        End If

        intDegrees = Int(dblLongitude + 0.00001) ' Add a small amount to the value to prevent roundoff error
        dblMinutes = (dblLongitude - intDegrees) * 60

        Return (Format(intDegrees, "000") & "-" & ConvertDoubleToString(dblMinutes, "00.00") & strEastWest).Replace(strDecimalSeparator, ".")

    End Function

    ''' <summary>
    ''' Keeps the width fixed for each panel state: intWidth with weather hidden, and twice intWidth
    ''' less 20 with it shown. This also runs when the code itself sets Width.
    ''' </summary>
    Private Sub PositionReport_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Me.btnWeather.Text = "Add Marine Weather Report" Then
            Me.Width = intWidth
        Else
            Me.Width = intWidth * 2 - 20
        End If

    End Sub

    ''' <summary>
    ''' Cancel still saves the GPS and location settings. Close then raises FormClosing, which calls
    ''' SaveParameters again while blnEnableOpen is True.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        SaveParameters()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Parses each field straight through ParseLatLong, checks the range and rewrites the text in
    ''' canonical form. A bad latitude shows a message and returns without checking longitude. A bad
    ''' longitude is reported but its text is left as typed.
    ''' </summary>
    Private Sub CleanUpPosition()

        Dim dblLatitude As Double = ParseLatLong(txtLatitude.Text.Trim)

        If dblLatitude < -90 Or dblLatitude > 90 Then
            MessageBox.Show("Latitude values must be in the range -90 to +90",
                              "Invalid latitude", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLatitude.Focus()
            Exit Sub
        Else
            txtLatitude.Text = FormatLatitude(dblLatitude)
        End If

        Dim dblLongitude As Double = ParseLatLong(txtLongitude.Text.Trim)

        If dblLongitude < -180 Or dblLongitude > 180 Then
            MessageBox.Show("Longitude values must be in the range -180 to +180",
                              "Invalid longitude", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtLongitude.Focus()
        Else
            txtLongitude.Text = FormatLongitude(dblLongitude)
        End If

    End Sub

    ''' <summary>
    ''' Called from SaveParameters. The position text is saved whatever the checkbox state. The
    ''' shared location is first marked invalid and only becomes valid again when the box is checked
    ''' and neither coordinate is exactly 0, so a point on the equator or the prime meridian stays
    ''' invalid.
    ''' </summary>
    Private Sub CheckUsePositionReportLocation()

        CleanUpPosition()


        ' Always save the position regardless of whether the checkbox is checked or not

        objINIFile.WriteString("Position Report", "Latitude", txtLatitude.Text.Trim())
        objINIFile.WriteString("Position Report", "Longitude", txtLongitude.Text.Trim())

        blnUsePositionReportLocation = chkUsePositionReportLocation.Checked

        objINIFile.WriteBoolean(CallsignAndQualifier, "Use Position Report Location", blnUsePositionReportLocation)

        objPositionReportLocation.blnValid = False


        ' Coordinates go through GetLatitude/GetLongitude before ParseLatLong, the same path Load
        ' uses.
        If chkUsePositionReportLocation.Checked Then

            objPositionReportLocation.dblLatitude = ParseLatLong(GetLatitude(txtLatitude.Text.Trim))
            objPositionReportLocation.dblLongitude = ParseLatLong(GetLongitude(txtLongitude.Text.Trim))

            objINIFile.WriteDouble(CallsignAndQualifier, "Position Report Latitude", objPositionReportLocation.dblLatitude)

            If (objPositionReportLocation.dblLatitude <> 0 And objPositionReportLocation.dblLongitude <> 0) Then

                objPositionReportLocation.blnValid = True

                ' Use the position report location for the grid square if there is no valid GPS position

                If blnUpdateGridSquareFromGPS And Not blnGPSPositionValid Then

                    ' This runs only when GPS grid updates are on but no GPS fix is valid, so a
                    ' live fix takes priority over the typed position. A leading "*" in the result
                    ' is treated as a failed conversion.
                    Dim strGridSquare = LatitudeLongitudeToGridSquare(objPositionReportLocation.dblLatitude, objPositionReportLocation.dblLongitude)

                    If Not strGridSquare(0) = "*" Then
                        strGridSquare = strGridSquare.ToUpper

                        ' The INI write and flush happen only when the grid square actually
                        ' changes.
                        If Not strGridSquare = strMyGridSquare Then
                            strMyGridSquare = strGridSquare
                            objINIFile.WriteString(CallsignAndQualifier, "Grid Square", strMyGridSquare)
                            objINIFile.Flush()

                        End If

                    End If

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' The GPS fields already hold canonical text from FormatLatitude/FormatLongitude, so they can
    ''' be copied straight into the report fields. The time comes from the shared fix time, and MGRS
    ''' is recomputed with the same range test as in Load.
    ''' </summary>
    Private Sub btnCopyGPSData_Click(sender As Object, e As EventArgs) Handles btnCopyGPSData.Click

        txtDateTime.Text = strGPSFix
        txtLatitude.Text = txtGPSLatitude.Text
        txtLongitude.Text = txtGPSLongitude.Text
        txtSpeed.Text = txtGPSSpeed.Text
        txtCourse.Text = txtGPSCourse.Text

        Dim dblLatitude As Double = ParseLatLong(GetLatitude(txtLatitude.Text))
        Dim dblLongitude As Double = ParseLatLong(GetLongitude(txtLongitude.Text))


        If dblLatitude > -80 And dblLatitude < 84 And dblLongitude >= -180 And dblLongitude <= 180 Then
            txtMGRS.Text = objSELSALORInterop.LatitudeLongitudeToMGRS(dblLatitude, dblLongitude)
        End If

    End Sub

    ''' <summary>
    ''' Steps run in order: check the date, tidy the comment, normalise latitude and then longitude,
    ''' add speed, course and comment, save the INI values, add optional weather lines, then store
    ''' the message and close. Any validation failure returns before anything is written.
    ''' </summary>
    Private Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' First build the position report
        Dim bdyReport As New StringBuilder


        ' Zulu time

        Dim dttReport As DateTime
        Dim strTimestamp As String


        ' Make sure the time is valid

        Try
            ' CDate parses using the current culture's date rules. Text it cannot parse jumps to
            ' the catch, which focuses the field and ends the post.
            dttReport = CDate(txtDateTime.Text)

        Catch
            MsgBox("Not a valid report date.", MsgBoxStyle.Exclamation)
            txtDateTime.Focus()

            Exit Sub

        End Try


        ' Line feeds are removed and carriage returns become spaces, so "a" CR LF "b" becomes "a
        ' b". This keeps the comment on the single "Comment:" line of the body.
        txtComment.Text = txtComment.Text.Trim.Replace(vbLf, "").Replace(vbCr, " ")

        ' The escaped "/" and ":" are written literally, so the body always reads yyyy/MM/dd HH:mm
        ' whatever the culture's separators.
        strTimestamp = dttReport.ToString("yyyy\/MM\/dd HH\:mm")

        bdyReport.Append("Date: " & strTimestamp & vbCrLf)


        ' Latitude

        CleanUpPosition()  ' to be sure it is clean

        txtLatitude.Text = txtLatitude.Text.Trim.ToUpper  ' Changed this just to clean up whitespace, allow lower case n,s,e,w

        ' The Latitude will be checked again, but we want to correct the view before we leave the dialog.

        Dim strLatitude As String = GetLatitude(txtLatitude.Text)

        ' A leading "*" marks an error from GetLatitude; Substring(1) shows the text without it.
        If strLatitude.StartsWith("*") Then
            MessageBox.Show(strLatitude.Substring(1))
            txtLatitude.Focus()
            Exit Sub
        Else
            txtLatitude.Text = strLatitude
        End If

        bdyReport.Append("Latitude: " & strLatitude & vbCrLf)


        ' Longitude


        txtLongitude.Text = txtLongitude.Text.Trim.ToUpper   ' Changed this just to clean up whitespace, allow lower case n,s,e,w

        ' The Longitude will be checked again, but we want to correct the view before we leave the dialog.

        Dim strLongitude As String = GetLongitude(txtLongitude.Text)

        ' Same "*" error check as for latitude, applied to the longitude result.
        If strLongitude.StartsWith("*") Then
            MessageBox.Show(strLongitude.Substring(1))
            txtLongitude.Focus()
            Exit Sub
        Else
            txtLongitude.Text = strLongitude
        End If

        bdyReport.Append("Longitude: " & strLongitude & vbCrLf)


        ' Speed
        Dim intCourse As Integer
        ' Speed is added only when it is numeric and between 1 and 600, not counting 600. Course
        ' is added only under the same speed range and for 0 to 359, so a stationary report
        ' carries neither line.
        Dim dblSpeed As Double = 0
        If IsNumeric(txtSpeed.Text) Then

            dblSpeed = ConvertStringToDouble(txtSpeed.Text, "PositionReport speed")

            If dblSpeed >= 1 And dblSpeed < 600 Then

                bdyReport.Append("Speed: " & ConvertDoubleToString(dblSpeed, "0.0") & vbCrLf)

            End If
        End If

        ' Course

        If IsNumeric(txtCourse.Text) Then
            ' The implicit string-to-Integer conversion rounds, so "12.6" becomes 13.
            intCourse = txtCourse.Text

            If dblSpeed >= 1 And dblSpeed < 600 And intCourse >= 0 And intCourse < 360 Then

                bdyReport.Append("Course: " & intCourse.ToString & "T" & vbCrLf)

            End If
        End If


        ' Comment

        bdyReport.Append("Comment: " & txtComment.Text & vbCrLf)


        ' Save current parameters

        strLastReport = txtDateTime.Text

        ' These values are written whether or not speed and course made it into the body. Speed is
        ' stored as "0.0" text, and course stays 0 when its text is not numeric.
        objINIFile.WriteString("Position Report", "Last Report", strLastReport)
        objINIFile.WriteString("Position Report", "Latitude", txtLatitude.Text)
        objINIFile.WriteString("Position Report", "Longitude", txtLongitude.Text)
        objINIFile.WriteString("Position Report", "Speed", ConvertDoubleToString(dblSpeed, "0.0"))
        objINIFile.WriteString("Position Report", "Course", intCourse.ToString)
        objINIFile.WriteString("Position Report", "Comment", txtComment.Text)

        objINIFile.WriteString("Position Report", "MGRS", txtMGRS.Text.Trim)


        ' Marine weather reports (optional)

        If grpWeatherReport.Enabled And Not btnWeather.Text = "Add Marine Weather Report" Then

            ' Weather lines are added only when the panel is shown. Each value is added only if it
            ' is numeric, or non-blank for the direction combos, and units are added as suffixes;
            ' for example, an air temperature of " 21.5 " gives "Air_Temp: 21.5C".
            With bdyReport

                .Append("Marine: Yes" & vbCrLf)

                ' Wind speed (Knots)

                If IsNumeric(txtWindSpeed.Text) Then

                    .Append("Wind_Speed: " & txtWindSpeed.Text.Trim & vbCrLf)

                End If

                ' Wind direction

                If cmbWindFrom.Text.Trim <> "" Then

                    .Append("Wind_Dir: " & cmbWindFrom.Text.Trim & vbCrLf)

                End If

                ' Barometer (Millibars)

                If IsNumeric(txtBarometer.Text) Then

                    .Append("Barometer: " & txtBarometer.Text.Trim & vbCrLf)

                End If

                ' Trend (Millibars)

                If IsNumeric(txtTrend.Text) Then

                    .Append("Trend: " & txtTrend.Text.Trim & vbCrLf)

                End If

                ' Cloud cover (Percent)

                If IsNumeric(txtCloudCover.Text) Then

                    .Append("Clouds: " & txtCloudCover.Text.Trim & "%" & vbCrLf)

                End If

                ' Visibility (Nautical miles)

                If IsNumeric(txtVisibility.Text) Then

                    .Append("Visibility: " & txtVisibility.Text.Trim & vbCrLf)

                End If

                ' Air temperature (Celsius)

                If IsNumeric(txtAirTemperature.Text) Then

                    .Append("Air_Temp: " & txtAirTemperature.Text.Trim & "C" & vbCrLf)

                End If

                ' Sea temperature (Celsius)

                If IsNumeric(txtSeaTemperature.Text) Then

                    .Append("Sea_Temp: " & txtSeaTemperature.Text.Trim & "C" & vbCrLf)

                End If

                ' Wave height (Meters)

                If IsNumeric(txtWaveHeight.Text) Then

                    .Append("Wave_Ht: " & txtWaveHeight.Text.Trim & "M" & vbCrLf)

                End If

                ' Wave direction

                If cmbWavesFrom.Text.Trim <> "" Then

                    .Append("Wave_Dir: " & cmbWavesFrom.Text.Trim & vbCrLf)

                End If

                ' Wave period (Seconds)

                If IsNumeric(txtWavePeriod.Text) Then

                    .Append("Wave_Per: " & txtWavePeriod.Text.Trim & vbCrLf)

                End If

                ' Surf height (Meters)

                If IsNumeric(txtSwellHeight.Text) Then

                    .Append("Swell_Ht: " & txtSwellHeight.Text.Trim & "M" & vbCrLf)

                End If

                ' Surf direction

                If cmbSwellFrom.Text.Trim <> "" Then

                    .Append("Swell_Dir: " & cmbSwellFrom.Text.Trim & vbCrLf)

                End If

                ' Surf period (Seconds)

                If IsNumeric(txtSwellPeriod.Text) Then

                    .Append("Swell_Per: " & txtSwellPeriod.Text.Trim & vbCrLf)

                End If


            End With

        End If


        ' Now create the position report object

        Dim objMessage As New Message

        ' The message is dated now in UTC and expires 21 days later. Sender, reply-to and source
        ' are all the user's callsign, and it is addressed to "QTH" and not sent peer-to-peer.
        ' EncodeMime runs only after every field, including Body, has been set.
        With objMessage

            .MessageDate = System.DateTime.UtcNow

            .ExpirationDate = System.DateTime.UtcNow.AddDays(21)

            .Sender = strMyCallsign

            .ReplyTo = strMyCallsign

            .Source = strMyCallsign

            .AddAddress("QTH", False)
            .PeerToPeer = False

            .Subject = "Position Report"
            .Body = bdyReport.ToString
            .EncodeMime()

            ' Save it in the database
            objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False)

            ' The pending flag is set by the MessageId of the message just saved to the Outbox.
            ' The main window is then notified and an immediate send is checked.
            objExpressDatabase.SetMessageSendPending(.MessageId, True, True)

            objMain.MessageSent()

            CheckImmediateServerSend(False)

        End With

        ' Conclude processing

        Me.lblLastReport.Text = "Your last position report was posted at " & strLastReport & " UTC"


        ' SaveParameters does not run after a post: with blnEnableOpen False the FormClosing call
        ' skips it. Close, not Hide: Mono ends ShowDialog on Hide but leaves the main window disabled.
        blnEnableOpen = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Normalises the input: uppercase, culture separator turned into ".", spaces tidied, the
    ''' hemisphere letter attached, and space-separated digit groups joined with "-". The text
    ''' before the first N or S is then parsed as DD-MM-SS, as decimal degrees or DD-MM.mm, or else
    ''' passed through. The result uses "." and looks like "33-51.90S", or it is an error text
    ''' starting with "*".
    ''' </summary>
    Private Function GetLatitude(ByVal strInput As String) As String
        Dim strNorthSouth As String

        ' Turning the culture separator into "." first lets the "\d+\.\d+" test recognise decimals
        ' typed under a culture that uses ",", for example "33,865S".
        strInput = CleanSpaces(strInput.Trim.ToUpper.Replace(chrDecimalSeparator, "."c), False)
        strInput = strInput.Replace(" N", "N")
        strInput = strInput.Replace("-N", "N")
        strInput = strInput.Replace(" S", "S")
        strInput = strInput.Replace("-S", "S")

        ' Example: "12 34 56N" becomes "12-34-56N", which the three-part branch then handles.
        If Regex.IsMatch(strInput, "\d+ \d+") Then
            strInput = strInput.Replace(" ", "-")

        End If

        ' First parse off the N or S and save it
        Dim strSaveInput As String = strInput

        strNorthSouth = ""

        For intChar = 0 To strInput.Length - 1
            ' Only the first hemisphere letter counts, and strSaveInput keeps just the text before
            ' it.
            If strInput(intChar) = "N" Or strInput(intChar) = "S" Then
                strNorthSouth = strInput(intChar)
                strSaveInput = strInput.Substring(0, intChar).Trim

                Exit For

            End If
        Next

        ' Now check the format of what is left.

        If Regex.IsMatch(strInput, "\d+\-\d+\-\d+") Then
            ' Format DD-MM-SS.ss

            ' Make sure we have a hemisphere qualifier


            If strNorthSouth = "" Then
                GetLatitude = "*Invalid latitude: Missing N/S hemisphere indicator on end of position"
                Exit Function

            End If

            ' Do the conversion to DD-MM.mm

            strSaveInput = strSaveInput.Replace("."c, chrDecimalSeparator)

            Dim strElements As String()

            strElements = strSaveInput.Split("-"c)

            Dim dblMinutes As Double = 0
            Dim dblSeconds As Double = 0


            Try
                ' CDbl throws on a part that is no number, where ConvertStringToDouble gives 0.
                dblMinutes = CDbl(strElements(1).Replace(","c, chrDecimalSeparator))
                dblSeconds = CDbl(strElements(2).Replace(","c, chrDecimalSeparator))

            Catch ex As Exception
                Return "*Invalid latitude syntax"

            End Try

            ' Seconds are folded into minutes, so "33-51-54S" gives 51 + 54/60 = 51.9 and then
            ' "33-51.90S". The degrees part is kept as typed.
            dblMinutes += dblSeconds / 60

            strInput = strElements(0) & "-" & dblMinutes.ToString("0.00") & strNorthSouth

        ElseIf Regex.IsMatch(strInput, "\d+\.\d+") Then
            ' Format DD.DDDD
            ' Changed this to handle DD-MM.mm as well

            Dim blnNegative As Boolean = False

            ' A sign belongs only to the degrees value. It is removed here, and a minus later
            ' picks the southern hemisphere.
            If strSaveInput.StartsWith("-") Then
                blnNegative = True
                strSaveInput = strSaveInput.Substring(1)
            ElseIf strSaveInput.StartsWith("+") Then
                strSaveInput = strSaveInput.Substring(1)
            End If

            strSaveInput = strSaveInput.Replace("."c, chrDecimalSeparator)

            Dim strElements As String()

            strElements = strSaveInput.Split("-"c)

            Dim dblDegrees As Double = 0
            Dim dblMinutes As Double = 0

            Try
                dblDegrees = ConvertStringToDouble(strElements(0), "")
                If strElements.Length > 1 Then dblMinutes = ConvertStringToDouble(strElements(1), "")

            Catch ex As Exception
                Return "*Invalid latitude value"

            End Try

            ' A minus sign together with N is rejected. A minus alone means S, and no letter with
            ' no sign defaults to N, so "45.5" gives "45-30.00N".
            If blnNegative Then
                If strNorthSouth = "N" Then
                    GetLatitude = "*Invalid latitude: Negative value in Northern hemisphere."
                    Exit Function
                End If

                strNorthSouth = "S"

            Else
                If strNorthSouth = "" Then strNorthSouth = "N"
            End If


            ' Because the sign was already removed, Fix acts as a floor. The fractional degrees
            ' are added as minutes to any minutes typed after "-", so "-33.865" gives 33 and 51.9,
            ' then "33-51.90S".
            Dim intDegrees As Integer = CInt(Fix(dblDegrees)) ' Degrees
            dblMinutes += 60 * (dblDegrees - intDegrees) ' Minutes

            strInput = (intDegrees).ToString & "-" & dblMinutes.ToString("0.00") & strNorthSouth

        Else

            ' Whole numbers without a decimal or a third part pass through unchanged when a letter
            ' is present, so "45-30N" stays "45-30N".
            If strNorthSouth = "" Then
                Return "*Invalid latitude: Missing N/S hemisphere indicator on end of position"

            End If

        End If

        ' The minutes were formatted under the culture, so the separator is turned back into "."
        ' for stored and displayed text.
        GetLatitude = strInput.Replace(chrDecimalSeparator, "."c)
    End Function

    ''' <summary>
    ''' Mirrors GetLatitude using E and W: a minus means W and a missing letter defaults to E. For
    ''' example, "-122.5" gives "122-30.00W", and "122-15-36W" gives 15 + 36/60 = 15.6, then
    ''' "122-15.60W".
    ''' </summary>
    Private Function GetLongitude(ByVal strInput As String) As String
        Dim strEastWest As String

        strInput = CleanSpaces(strInput.Trim.ToUpper.Replace(chrDecimalSeparator, "."c), False)
        strInput = strInput.Replace(" W", "W")
        strInput = strInput.Replace("-W", "W")
        strInput = strInput.Replace(" E", "E")
        strInput = strInput.Replace("-E", "E")

        If Regex.IsMatch(strInput, "\d+ \d+") Then
            strInput = strInput.Replace(" ", "-")

        End If

        ' First parse off the E or W and save it
        Dim strSaveInput As String = strInput


        strEastWest = ""

        For intChar = 0 To strInput.Length - 1
            If strInput(intChar) = "E" Or strInput(intChar) = "W" Then
                strEastWest = strInput(intChar)
                strSaveInput = strInput.Substring(0, intChar).Trim

                Exit For

            End If
        Next

        ' Now check the format of what is left.

        If Regex.IsMatch(strInput, "\d+\-\d+\-\d+") Then
            ' Format DD-MM-SS.ss

            ' Make sure we have a hemisphere qualifier


            If strEastWest = "" Then
                GetLongitude = "*Invalid longitude: Missing E/W hemisphere indicator on end of position"
                Exit Function

            End If

            ' Do the conversion to DD-MM.mm

            strSaveInput = strSaveInput.Replace("."c, chrDecimalSeparator)

            Dim strElements As String()

            strElements = strSaveInput.Split("-"c)

            Dim dblMinutes As Double
            Dim dblSeconds As Double

            Try
                ' CDbl throws on a part that is no number, where ConvertStringToDouble gives 0.
                dblMinutes = CDbl(strElements(1).Replace(","c, chrDecimalSeparator))
                dblSeconds = CDbl(strElements(2).Replace(","c, chrDecimalSeparator))

            Catch ex As Exception
                Return "*Invalid longitude syntax"

            End Try

            dblMinutes += dblSeconds / 60

            strInput = strElements(0) & "-" & dblMinutes.ToString("0.00") & strEastWest

        ElseIf Regex.IsMatch(strInput, "\d+\.\d+") Then
            ' Format DD-MM.mm or DD.DDDD

            Dim blnNegative As Boolean = False

            If strSaveInput.StartsWith("-") Then
                blnNegative = True
                strSaveInput = strSaveInput.Substring(1)
            ElseIf strSaveInput.StartsWith("+") Then
                strSaveInput = strSaveInput.Substring(1)
            End If


            strSaveInput = strSaveInput.Replace(".", chrDecimalSeparator)

            Dim strElements As String()

            strElements = strSaveInput.Split("-"c)

            Dim dblDegrees As Double = 0
            Dim dblMinutes As Double = 0

            Try
                ' Here CDbl parses the parts, so text that is not a number raises an exception and
                ' leads to "*Invalid longitude value".
                dblDegrees = CDbl(strElements(0))
                If strElements.Length > 1 Then dblMinutes = CDbl(strElements(1))

            Catch ex As Exception
                Return "*Invalid longitude value"

            End Try

            If blnNegative Then
                If strEastWest = "E" Then
                    GetLongitude = "*Invalid longitude: Negative value in Eastern hemisphere."
                    Exit Function
                End If

                strEastWest = "W"
            Else
                If strEastWest = "" Then strEastWest = "E"
            End If

            Dim intDegrees As Integer = CInt(Fix(dblDegrees)) ' Degrees
            dblMinutes += 60 * (dblDegrees - intDegrees) ' Minutes

            strInput = (intDegrees).ToString & "-" & dblMinutes.ToString("0.00") & strEastWest

        Else
            If strEastWest = "" Then
                Return "*Invalid longitude: Missing E/W hemisphere indicator on end of position"
            End If

        End If

        Return strInput.Replace(chrDecimalSeparator, "."c)
    End Function

    Private Sub btnUseCurrentTime_Click(sender As Object, e As EventArgs) Handles btnUseCurrentTime.Click

        txtDateTime.Text = Globals.TimestampEx

    End Sub

    ''' <summary>
    ''' Toggles the weather panel and the button caption that both Resize and btnPost_Click check.
    ''' </summary>
    Private Sub btnWeather_Click(sender As Object, e As EventArgs) Handles btnWeather.Click

        If btnWeather.Text = "Add Marine Weather Report" Then
            btnWeather.Text = "Position Report Only"
            ' Setting Width raises Resize, which sees the new caption and settles the width at
            ' intWidth * 2 - 20.
            Me.Width = intWidth * 2

            grpWeatherReport.Enabled = True
        Else
            btnWeather.Text = "Add Marine Weather Report"
            ' Resize then sets the width back to intWidth; this sum matches the value Load stored
            ' in intWidth.
            Me.Width = Me.grpGPSSerialPort.Width + 40

            grpWeatherReport.Enabled = False
        End If

    End Sub


    ''' <summary>
    ''' Both connection combos send their changes through ParametersChanged.
    ''' </summary>
    Private Sub cmbGPSBaud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGPSBaud.SelectedIndexChanged
        Call ParametersChanged()
    End Sub

    ''' <summary>
    ''' Marks the shared fix as not valid, refreshes the main window's GPS icon, updates which
    ''' fields can be edited, and reopens the GPS only once Load has finished.
    ''' </summary>
    Private Sub ParametersChanged()


        ' Patched as a result of known false fix changing:

        blnGPSPositionValid = False

        objMain.SetGPSPositionIcon()

        EnableFields()

        If blnEnableOpen Then
            Call OpenConnection()
        End If

    End Sub

    ''' <summary>
    ''' Updates the global at once; the INI copy is written in SaveParameters.
    ''' </summary>
    Private Sub chkUpdateGridSquareFromGPS_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateGridSquareFromGPS.CheckedChanged
        blnUpdateGridSquareFromGPS = chkUpdateGridSquareFromGPS.Checked

    End Sub

    ''' <summary>
    ''' Converts the MGRS text into decimal degrees, then passes them through
    ''' GetLatitude/GetLongitude to get canonical text, for example -33.865 to "33-51.90S". ToString
    ''' follows the culture, and GetLatitude handles its decimal separator.
    ''' </summary>
    Private Sub btnUseMGRS_Click(sender As Object, e As EventArgs) Handles btnUseMGRS.Click

        Dim strMGRS = txtMGRS.Text.Trim

        If Not strMGRS = "" Then

            Dim ll = objSELSALORInterop.MGRStoLatitudeLongitude(strMGRS)

            If ll.blnValid Then

                txtLatitude.Text = GetLatitude(ll.dblLatitude.ToString)
                txtLongitude.Text = GetLongitude(ll.dblLongitude.ToString)

            Else
                MessageBox.Show(ll.strError)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs on every way of closing the form; SaveParameters itself checks blnEnableOpen.
    ''' </summary>
    Private Sub PositionReport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        SaveParameters()

    End Sub

    ''' <summary>
    ''' Does nothing unless blnEnableOpen is True. It copies the connection settings into the
    ''' globals and the "GPS" INI section, updates the report location through
    ''' CheckUsePositionReportLocation, and finishes with one Flush that also covers that method's
    ''' writes.
    ''' </summary>
    Private Sub SaveParameters()

        If blnEnableOpen Then

            strGPSSerialPort = cmbGPSSerialPort.Text.Trim
            strGPSBaud = cmbGPSBaud.Text.Trim

            strGPSIPaddress = txtIPaddress.Text.Trim
            strGPSIPport = txtIPport.Text.Trim

            objINIFile.WriteString("GPS", "Serial Port", strGPSSerialPort)
            objINIFile.WriteString("GPS", "Serial Baud", strGPSBaud)
            objINIFile.WriteString("GPS", "IP Address", strGPSIPaddress)
            objINIFile.WriteString("GPS", "IP Port", strGPSIPport)

            blnUpdateGridSquareFromGPS = chkUpdateGridSquareFromGPS.Checked

            objINIFile.WriteBoolean("GPS", "Update grid square from GPS", blnUpdateGridSquareFromGPS)

            Call CheckUsePositionReportLocation()

            objINIFile.Flush()
        End If
    End Sub

    ''' <summary>
    ''' Leaving either field cleans up both coordinates, so a latitude error can pull focus back
    ''' even after longitude is edited.
    ''' </summary>
    Private Sub txtLatitude_Leave(sender As Object, e As EventArgs) Handles txtLatitude.Leave
        Call CleanUpPosition()
    End Sub

    Private Sub txtLongitude_Leave(sender As Object, e As EventArgs) Handles txtLongitude.Leave
        Call CleanUpPosition()
    End Sub

    Private Sub txtIPaddress_Leave(sender As Object, e As EventArgs) Handles txtIPaddress.Leave


    End Sub

    Private Sub txtIPport_Leave(sender As Object, e As EventArgs) Handles txtIPport.Leave

    End Sub

    ''' <summary>
    ''' Passes the force flag through to OpenGPS, which Load and ParametersChanged do not do.
    ''' </summary>
    Private Sub btnOpenConnection_Click(sender As Object, e As EventArgs) Handles btnOpenConnection.Click
        OpenConnection(True)
    End Sub

    ''' <summary>
    ''' For TCP/IP, both address and port must be present; for a serial port, the baud must be
    ''' present. If one is missing, that field gets focus and nothing is opened. Both kinds of
    ''' setting are always passed to OpenGPS, and any error text it returns is shown.
    ''' </summary>
    Private Sub OpenConnection(Optional blnForce As Boolean = False)
        Dim strPort As String = cmbGPSSerialPort.Text.Trim
        Dim strBaud As String = cmbGPSBaud.Text.Trim
        Dim strIPAddress = txtIPaddress.Text.Trim
        Dim strIPPort As String = txtIPport.Text.Trim


        If Not strPort = "None" Then
            If strPort = "TCP/IP" Then
                If strIPAddress = "" Then
                    txtIPaddress.Focus()
                    Exit Sub
                End If

                If strIPPort = "" Then
                    txtIPport.Focus()
                    Exit Sub
                End If
            Else
                If strBaud = "" Then
                    cmbGPSBaud.Focus()
                    Exit Sub
                End If

            End If

            Dim strError As String

            strError = objGPS.OpenGPS(strPort, strBaud, strIPAddress, strIPPort, blnForce)

            If Not strError = "" Then
                MsgBox("Error opening GPS: " & strError)
            End If
        Else
            ' Only the "None" choice updates the global port here; other choices reach it through
            ' SaveParameters.
            strGPSSerialPort = strPort
            objGPS.CloseGPS()

            strGPSStatus = ""

        End If
    End Sub

    Private Sub cmbGPSSerialPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGPSSerialPort.SelectedIndexChanged
        Call ParametersChanged()
    End Sub

End Class

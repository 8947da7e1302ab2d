<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PositionReport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PositionReport))
        Me.grpPositionReport = New System.Windows.Forms.GroupBox()
        Me.chkUsePositionReportLocation = New System.Windows.Forms.CheckBox()
        Me.btnUseMGRS = New System.Windows.Forms.Button()
        Me.txtMGRS = New System.Windows.Forms.TextBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.btnCopyGPSData = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblLastReport = New System.Windows.Forms.Label()
        Me.btnUseCurrentTime = New System.Windows.Forms.Button()
        Me.txtDateTime = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtCourse = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtComment = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.btnPost = New System.Windows.Forms.Button()
        Me.btnWeather = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtSpeed = New System.Windows.Forms.TextBox()
        Me.txtLongitude = New System.Windows.Forms.TextBox()
        Me.txtLatitude = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.grpWeatherReport = New System.Windows.Forms.GroupBox()
        Me.cmbWindFrom = New System.Windows.Forms.ComboBox()
        Me.grpPrimarySwell = New System.Windows.Forms.GroupBox()
        Me.cmbSwellFrom = New System.Windows.Forms.ComboBox()
        Me.txtSwellPeriod = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.txtSwellHeight = New System.Windows.Forms.TextBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.grpWindWaves = New System.Windows.Forms.GroupBox()
        Me.cmbWavesFrom = New System.Windows.Forms.ComboBox()
        Me.txtWavePeriod = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.txtWaveHeight = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtSeaTemperature = New System.Windows.Forms.TextBox()
        Me.txtAirTemperature = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.txtVisibility = New System.Windows.Forms.TextBox()
        Me.txtCloudCover = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.txtTrend = New System.Windows.Forms.TextBox()
        Me.txtBarometer = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.txtWindSpeed = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tmrUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbGPSSerialPort = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbGPSBaud = New System.Windows.Forms.ComboBox()
        Me.lblGPRMC = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.txtGPSLatitude = New System.Windows.Forms.TextBox()
        Me.txtGPSLongitude = New System.Windows.Forms.TextBox()
        Me.txtGPSSpeed = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtGPSCourse = New System.Windows.Forms.TextBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.grpGPSSerialPort = New System.Windows.Forms.GroupBox()
        Me.btnOpenConnection = New System.Windows.Forms.Button()
        Me.txtIPport = New System.Windows.Forms.TextBox()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.txtIPaddress = New System.Windows.Forms.TextBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.grpStatus = New System.Windows.Forms.GroupBox()
        Me.txtGridSquare = New System.Windows.Forms.TextBox()
        Me.chkUpdateGridSquareFromGPS = New System.Windows.Forms.CheckBox()
        Me.grpPositionReport.SuspendLayout()
        Me.grpWeatherReport.SuspendLayout()
        Me.grpPrimarySwell.SuspendLayout()
        Me.grpWindWaves.SuspendLayout()
        Me.grpGPSSerialPort.SuspendLayout()
        Me.grpStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpPositionReport
        '
        Me.grpPositionReport.Controls.Add(Me.chkUsePositionReportLocation)
        Me.grpPositionReport.Controls.Add(Me.btnUseMGRS)
        Me.grpPositionReport.Controls.Add(Me.txtMGRS)
        Me.grpPositionReport.Controls.Add(Me.Label43)
        Me.grpPositionReport.Controls.Add(Me.Label44)
        Me.grpPositionReport.Controls.Add(Me.Label42)
        Me.grpPositionReport.Controls.Add(Me.btnCopyGPSData)
        Me.grpPositionReport.Controls.Add(Me.btnCancel)
        Me.grpPositionReport.Controls.Add(Me.lblLastReport)
        Me.grpPositionReport.Controls.Add(Me.btnUseCurrentTime)
        Me.grpPositionReport.Controls.Add(Me.txtDateTime)
        Me.grpPositionReport.Controls.Add(Me.Label13)
        Me.grpPositionReport.Controls.Add(Me.Label9)
        Me.grpPositionReport.Controls.Add(Me.txtCourse)
        Me.grpPositionReport.Controls.Add(Me.Label7)
        Me.grpPositionReport.Controls.Add(Me.txtComment)
        Me.grpPositionReport.Controls.Add(Me.Label32)
        Me.grpPositionReport.Controls.Add(Me.btnPost)
        Me.grpPositionReport.Controls.Add(Me.btnWeather)
        Me.grpPositionReport.Controls.Add(Me.Label8)
        Me.grpPositionReport.Controls.Add(Me.txtSpeed)
        Me.grpPositionReport.Controls.Add(Me.txtLongitude)
        Me.grpPositionReport.Controls.Add(Me.txtLatitude)
        Me.grpPositionReport.Controls.Add(Me.Label6)
        Me.grpPositionReport.Controls.Add(Me.Label5)
        Me.grpPositionReport.Controls.Add(Me.Label4)
        Me.grpPositionReport.Location = New System.Drawing.Point(12, 286)
        Me.grpPositionReport.Name = "grpPositionReport"
        Me.grpPositionReport.Size = New System.Drawing.Size(453, 334)
        Me.grpPositionReport.TabIndex = 0
        Me.grpPositionReport.TabStop = False
        Me.grpPositionReport.Text = "Position Report"
        '
        'chkUsePositionReportLocation
        '
        Me.chkUsePositionReportLocation.AutoSize = True
        Me.chkUsePositionReportLocation.Location = New System.Drawing.Point(52, 305)
        Me.chkUsePositionReportLocation.Name = "chkUsePositionReportLocation"
        Me.chkUsePositionReportLocation.Size = New System.Drawing.Size(349, 17)
        Me.chkUsePositionReportLocation.TabIndex = 29
        Me.chkUsePositionReportLocation.Text = "If no GPS position, use position report location as my current location"
        Me.chkUsePositionReportLocation.UseVisualStyleBackColor = True
        '
        'btnUseMGRS
        '
        Me.btnUseMGRS.Location = New System.Drawing.Point(274, 185)
        Me.btnUseMGRS.Name = "btnUseMGRS"
        Me.btnUseMGRS.Size = New System.Drawing.Size(77, 20)
        Me.btnUseMGRS.TabIndex = 28
        Me.btnUseMGRS.Text = "Use MGRS"
        Me.btnUseMGRS.UseVisualStyleBackColor = True
        '
        'txtMGRS
        '
        Me.txtMGRS.Location = New System.Drawing.Point(137, 185)
        Me.txtMGRS.Name = "txtMGRS"
        Me.txtMGRS.Size = New System.Drawing.Size(131, 20)
        Me.txtMGRS.TabIndex = 27
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Location = New System.Drawing.Point(38, 187)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(100, 13)
        Me.Label43.TabIndex = 26
        Me.Label43.Text = "MGRS coordinates:"
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Location = New System.Drawing.Point(12, 106)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(401, 13)
        Me.Label44.TabIndex = 25
        Me.Label44.Text = "(Latitude/longitude may be entered as DD.DDDD, or DD-MM.MMx, or DD-MM-SSx)"
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.Location = New System.Drawing.Point(323, 80)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(29, 13)
        Me.Label42.TabIndex = 23
        Me.Label42.Text = "UTC"
        '
        'btnCopyGPSData
        '
        Me.btnCopyGPSData.Location = New System.Drawing.Point(84, 38)
        Me.btnCopyGPSData.Name = "btnCopyGPSData"
        Me.btnCopyGPSData.Size = New System.Drawing.Size(122, 29)
        Me.btnCopyGPSData.TabIndex = 0
        Me.btnCopyGPSData.Text = "Use GPS Position"
        Me.btnCopyGPSData.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(314, 266)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(117, 29)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Close"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblLastReport
        '
        Me.lblLastReport.Location = New System.Drawing.Point(50, 16)
        Me.lblLastReport.Name = "lblLastReport"
        Me.lblLastReport.Size = New System.Drawing.Size(352, 13)
        Me.lblLastReport.TabIndex = 20
        Me.lblLastReport.Text = "Your last position report was posted at 0000/00/00 00:00 UTC"
        Me.lblLastReport.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnUseCurrentTime
        '
        Me.btnUseCurrentTime.Location = New System.Drawing.Point(246, 38)
        Me.btnUseCurrentTime.Name = "btnUseCurrentTime"
        Me.btnUseCurrentTime.Size = New System.Drawing.Size(122, 29)
        Me.btnUseCurrentTime.TabIndex = 1
        Me.btnUseCurrentTime.Text = "Use Current Time"
        Me.btnUseCurrentTime.UseVisualStyleBackColor = True
        '
        'txtDateTime
        '
        Me.txtDateTime.Location = New System.Drawing.Point(198, 77)
        Me.txtDateTime.Name = "txtDateTime"
        Me.txtDateTime.Size = New System.Drawing.Size(119, 20)
        Me.txtDateTime.TabIndex = 2
        Me.txtDateTime.Text = "0000-00-00 00:00"
        Me.txtDateTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(100, 80)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(96, 13)
        Me.Label13.TabIndex = 17
        Me.Label13.Text = "Report Date/Time:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(357, 158)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(29, 13)
        Me.Label9.TabIndex = 15
        Me.Label9.Text = "True"
        '
        'txtCourse
        '
        Me.txtCourse.Location = New System.Drawing.Point(274, 155)
        Me.txtCourse.Name = "txtCourse"
        Me.txtCourse.Size = New System.Drawing.Size(77, 20)
        Me.txtCourse.TabIndex = 6
        Me.txtCourse.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(225, 158)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(43, 13)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Course:"
        '
        'txtComment
        '
        Me.txtComment.Location = New System.Drawing.Point(137, 217)
        Me.txtComment.MaxLength = 148
        Me.txtComment.Multiline = True
        Me.txtComment.Name = "txtComment"
        Me.txtComment.Size = New System.Drawing.Size(296, 37)
        Me.txtComment.TabIndex = 7
        '
        'Label32
        '
        Me.Label32.Location = New System.Drawing.Point(22, 214)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(125, 34)
        Me.Label32.TabIndex = 11
        Me.Label32.Text = "     Comment - 148 Characters Maximum:"
        '
        'btnPost
        '
        Me.btnPost.Location = New System.Drawing.Point(191, 266)
        Me.btnPost.Name = "btnPost"
        Me.btnPost.Size = New System.Drawing.Size(117, 29)
        Me.btnPost.TabIndex = 9
        Me.btnPost.Text = "Post Report"
        Me.btnPost.UseVisualStyleBackColor = True
        '
        'btnWeather
        '
        Me.btnWeather.Location = New System.Drawing.Point(23, 266)
        Me.btnWeather.Name = "btnWeather"
        Me.btnWeather.Size = New System.Drawing.Size(162, 29)
        Me.btnWeather.TabIndex = 8
        Me.btnWeather.Text = "Add Marine Weather Report"
        Me.btnWeather.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(179, 158)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(34, 13)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Knots"
        '
        'txtSpeed
        '
        Me.txtSpeed.Location = New System.Drawing.Point(94, 155)
        Me.txtSpeed.Name = "txtSpeed"
        Me.txtSpeed.Size = New System.Drawing.Size(77, 20)
        Me.txtSpeed.TabIndex = 5
        Me.txtSpeed.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLongitude
        '
        Me.txtLongitude.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtLongitude.Location = New System.Drawing.Point(273, 129)
        Me.txtLongitude.Name = "txtLongitude"
        Me.txtLongitude.Size = New System.Drawing.Size(77, 20)
        Me.txtLongitude.TabIndex = 4
        Me.txtLongitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLatitude
        '
        Me.txtLatitude.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtLatitude.Location = New System.Drawing.Point(94, 129)
        Me.txtLatitude.Name = "txtLatitude"
        Me.txtLatitude.Size = New System.Drawing.Size(77, 20)
        Me.txtLatitude.TabIndex = 3
        Me.txtLatitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(47, 158)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(41, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Speed:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(216, 132)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(57, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Longitude:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(40, 132)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Latitude:"
        '
        'grpWeatherReport
        '
        Me.grpWeatherReport.Controls.Add(Me.cmbWindFrom)
        Me.grpWeatherReport.Controls.Add(Me.grpPrimarySwell)
        Me.grpWeatherReport.Controls.Add(Me.grpWindWaves)
        Me.grpWeatherReport.Controls.Add(Me.txtSeaTemperature)
        Me.grpWeatherReport.Controls.Add(Me.txtAirTemperature)
        Me.grpWeatherReport.Controls.Add(Me.Label28)
        Me.grpWeatherReport.Controls.Add(Me.Label29)
        Me.grpWeatherReport.Controls.Add(Me.Label30)
        Me.grpWeatherReport.Controls.Add(Me.Label31)
        Me.grpWeatherReport.Controls.Add(Me.txtVisibility)
        Me.grpWeatherReport.Controls.Add(Me.txtCloudCover)
        Me.grpWeatherReport.Controls.Add(Me.Label24)
        Me.grpWeatherReport.Controls.Add(Me.Label25)
        Me.grpWeatherReport.Controls.Add(Me.Label26)
        Me.grpWeatherReport.Controls.Add(Me.Label27)
        Me.grpWeatherReport.Controls.Add(Me.txtTrend)
        Me.grpWeatherReport.Controls.Add(Me.txtBarometer)
        Me.grpWeatherReport.Controls.Add(Me.Label18)
        Me.grpWeatherReport.Controls.Add(Me.Label19)
        Me.grpWeatherReport.Controls.Add(Me.Label22)
        Me.grpWeatherReport.Controls.Add(Me.Label23)
        Me.grpWeatherReport.Controls.Add(Me.txtWindSpeed)
        Me.grpWeatherReport.Controls.Add(Me.Label12)
        Me.grpWeatherReport.Controls.Add(Me.Label11)
        Me.grpWeatherReport.Controls.Add(Me.Label10)
        Me.grpWeatherReport.Enabled = False
        Me.grpWeatherReport.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpWeatherReport.Location = New System.Drawing.Point(483, 12)
        Me.grpWeatherReport.Name = "grpWeatherReport"
        Me.grpWeatherReport.Size = New System.Drawing.Size(453, 299)
        Me.grpWeatherReport.TabIndex = 2
        Me.grpWeatherReport.TabStop = False
        Me.grpWeatherReport.Text = "Weather Report (Marine Users Only)"
        '
        'cmbWindFrom
        '
        Me.cmbWindFrom.FormattingEnabled = True
        Me.cmbWindFrom.Items.AddRange(New Object() {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW", "N"})
        Me.cmbWindFrom.Location = New System.Drawing.Point(314, 28)
        Me.cmbWindFrom.Name = "cmbWindFrom"
        Me.cmbWindFrom.Size = New System.Drawing.Size(43, 21)
        Me.cmbWindFrom.TabIndex = 1
        '
        'grpPrimarySwell
        '
        Me.grpPrimarySwell.Controls.Add(Me.cmbSwellFrom)
        Me.grpPrimarySwell.Controls.Add(Me.txtSwellPeriod)
        Me.grpPrimarySwell.Controls.Add(Me.Label3)
        Me.grpPrimarySwell.Controls.Add(Me.Label33)
        Me.grpPrimarySwell.Controls.Add(Me.txtSwellHeight)
        Me.grpPrimarySwell.Controls.Add(Me.Label35)
        Me.grpPrimarySwell.Controls.Add(Me.Label36)
        Me.grpPrimarySwell.Controls.Add(Me.Label37)
        Me.grpPrimarySwell.Location = New System.Drawing.Point(18, 212)
        Me.grpPrimarySwell.Name = "grpPrimarySwell"
        Me.grpPrimarySwell.Size = New System.Drawing.Size(418, 73)
        Me.grpPrimarySwell.TabIndex = 12
        Me.grpPrimarySwell.TabStop = False
        Me.grpPrimarySwell.Text = "Primary Swell"
        '
        'cmbSwellFrom
        '
        Me.cmbSwellFrom.FormattingEnabled = True
        Me.cmbSwellFrom.Items.AddRange(New Object() {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW", "N"})
        Me.cmbSwellFrom.Location = New System.Drawing.Point(296, 16)
        Me.cmbSwellFrom.Name = "cmbSwellFrom"
        Me.cmbSwellFrom.Size = New System.Drawing.Size(43, 21)
        Me.cmbSwellFrom.TabIndex = 14
        '
        'txtSwellPeriod
        '
        Me.txtSwellPeriod.Location = New System.Drawing.Point(199, 43)
        Me.txtSwellPeriod.Name = "txtSwellPeriod"
        Me.txtSwellPeriod.Size = New System.Drawing.Size(44, 20)
        Me.txtSwellPeriod.TabIndex = 15
        Me.txtSwellPeriod.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(249, 46)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Seconds"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(121, 46)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(68, 13)
        Me.Label33.TabIndex = 28
        Me.Label33.Text = "Swell Period:"
        '
        'txtSwellHeight
        '
        Me.txtSwellHeight.Location = New System.Drawing.Point(88, 17)
        Me.txtSwellHeight.Name = "txtSwellHeight"
        Me.txtSwellHeight.Size = New System.Drawing.Size(44, 20)
        Me.txtSwellHeight.TabIndex = 13
        Me.txtSwellHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(232, 20)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(61, 13)
        Me.Label35.TabIndex = 24
        Me.Label35.Text = "Swell From:"
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(151, 20)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(39, 13)
        Me.Label36.TabIndex = 23
        Me.Label36.Text = "Meters"
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(13, 19)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(69, 13)
        Me.Label37.TabIndex = 22
        Me.Label37.Text = "Swell Height:"
        '
        'grpWindWaves
        '
        Me.grpWindWaves.Controls.Add(Me.cmbWavesFrom)
        Me.grpWindWaves.Controls.Add(Me.txtWavePeriod)
        Me.grpWindWaves.Controls.Add(Me.Label20)
        Me.grpWindWaves.Controls.Add(Me.Label21)
        Me.grpWindWaves.Controls.Add(Me.txtWaveHeight)
        Me.grpWindWaves.Controls.Add(Me.Label15)
        Me.grpWindWaves.Controls.Add(Me.Label16)
        Me.grpWindWaves.Controls.Add(Me.Label17)
        Me.grpWindWaves.Location = New System.Drawing.Point(17, 135)
        Me.grpWindWaves.Name = "grpWindWaves"
        Me.grpWindWaves.Size = New System.Drawing.Size(419, 71)
        Me.grpWindWaves.TabIndex = 8
        Me.grpWindWaves.TabStop = False
        Me.grpWindWaves.Text = "Wind Waves"
        '
        'cmbWavesFrom
        '
        Me.cmbWavesFrom.FormattingEnabled = True
        Me.cmbWavesFrom.Items.AddRange(New Object() {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW", "N"})
        Me.cmbWavesFrom.Location = New System.Drawing.Point(297, 16)
        Me.cmbWavesFrom.Name = "cmbWavesFrom"
        Me.cmbWavesFrom.Size = New System.Drawing.Size(43, 21)
        Me.cmbWavesFrom.TabIndex = 10
        '
        'txtWavePeriod
        '
        Me.txtWavePeriod.Location = New System.Drawing.Point(199, 42)
        Me.txtWavePeriod.Name = "txtWavePeriod"
        Me.txtWavePeriod.Size = New System.Drawing.Size(44, 20)
        Me.txtWavePeriod.TabIndex = 11
        Me.txtWavePeriod.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(249, 45)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(49, 13)
        Me.Label20.TabIndex = 29
        Me.Label20.Text = "Seconds"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(121, 45)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(72, 13)
        Me.Label21.TabIndex = 28
        Me.Label21.Text = "Wave Period:"
        '
        'txtWaveHeight
        '
        Me.txtWaveHeight.Location = New System.Drawing.Point(89, 16)
        Me.txtWaveHeight.Name = "txtWaveHeight"
        Me.txtWaveHeight.Size = New System.Drawing.Size(44, 20)
        Me.txtWaveHeight.TabIndex = 9
        Me.txtWaveHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(219, 19)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 13)
        Me.Label15.TabIndex = 24
        Me.Label15.Text = "Waves From:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(139, 19)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(39, 13)
        Me.Label16.TabIndex = 23
        Me.Label16.Text = "Meters"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 19)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(73, 13)
        Me.Label17.TabIndex = 22
        Me.Label17.Text = "Wave Height:"
        '
        'txtSeaTemperature
        '
        Me.txtSeaTemperature.Location = New System.Drawing.Point(314, 109)
        Me.txtSeaTemperature.Name = "txtSeaTemperature"
        Me.txtSeaTemperature.Size = New System.Drawing.Size(44, 20)
        Me.txtSeaTemperature.TabIndex = 7
        Me.txtSeaTemperature.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtAirTemperature
        '
        Me.txtAirTemperature.Location = New System.Drawing.Point(106, 109)
        Me.txtAirTemperature.Name = "txtAirTemperature"
        Me.txtAirTemperature.Size = New System.Drawing.Size(44, 20)
        Me.txtAirTemperature.TabIndex = 6
        Me.txtAirTemperature.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(364, 112)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(40, 13)
        Me.Label28.TabIndex = 37
        Me.Label28.Text = "Celsius"
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(219, 112)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(92, 13)
        Me.Label29.TabIndex = 36
        Me.Label29.Text = "Sea Temperature:"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(156, 112)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(40, 13)
        Me.Label30.TabIndex = 35
        Me.Label30.Text = "Celsius"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(15, 112)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(85, 13)
        Me.Label31.TabIndex = 34
        Me.Label31.Text = "Air Temperature:"
        '
        'txtVisibility
        '
        Me.txtVisibility.Location = New System.Drawing.Point(314, 83)
        Me.txtVisibility.Name = "txtVisibility"
        Me.txtVisibility.Size = New System.Drawing.Size(44, 20)
        Me.txtVisibility.TabIndex = 5
        Me.txtVisibility.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtCloudCover
        '
        Me.txtCloudCover.Location = New System.Drawing.Point(106, 83)
        Me.txtCloudCover.Name = "txtCloudCover"
        Me.txtCloudCover.Size = New System.Drawing.Size(44, 20)
        Me.txtCloudCover.TabIndex = 4
        Me.txtCloudCover.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(364, 86)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(73, 13)
        Me.Label24.TabIndex = 31
        Me.Label24.Text = "Nautical Miles"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(265, 86)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(46, 13)
        Me.Label25.TabIndex = 30
        Me.Label25.Text = "Visibility:"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(156, 86)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(44, 13)
        Me.Label26.TabIndex = 29
        Me.Label26.Text = "Percent"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(32, 86)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(68, 13)
        Me.Label27.TabIndex = 28
        Me.Label27.Text = "Cloud Cover:"
        '
        'txtTrend
        '
        Me.txtTrend.Location = New System.Drawing.Point(314, 55)
        Me.txtTrend.Name = "txtTrend"
        Me.txtTrend.Size = New System.Drawing.Size(44, 20)
        Me.txtTrend.TabIndex = 3
        Me.txtTrend.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtBarometer
        '
        Me.txtBarometer.Location = New System.Drawing.Point(106, 55)
        Me.txtBarometer.Name = "txtBarometer"
        Me.txtBarometer.Size = New System.Drawing.Size(44, 20)
        Me.txtBarometer.TabIndex = 2
        Me.txtBarometer.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(364, 58)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(44, 13)
        Me.Label18.TabIndex = 25
        Me.Label18.Text = "Millibars"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(219, 58)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(89, 13)
        Me.Label19.TabIndex = 24
        Me.Label19.Text = "Three hour trend:"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(156, 58)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(44, 13)
        Me.Label22.TabIndex = 23
        Me.Label22.Text = "Millibars"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(42, 58)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(58, 13)
        Me.Label23.TabIndex = 22
        Me.Label23.Text = "Barometer:"
        '
        'txtWindSpeed
        '
        Me.txtWindSpeed.Location = New System.Drawing.Point(106, 29)
        Me.txtWindSpeed.Name = "txtWindSpeed"
        Me.txtWindSpeed.Size = New System.Drawing.Size(44, 20)
        Me.txtWindSpeed.TabIndex = 0
        Me.txtWindSpeed.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(247, 32)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(61, 13)
        Me.Label12.TabIndex = 7
        Me.Label12.Text = "Wind From:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(156, 32)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(34, 13)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "Knots"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(31, 32)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(69, 13)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "Wind Speed:"
        '
        'tmrUpdate
        '
        Me.tmrUpdate.Enabled = True
        Me.tmrUpdate.Interval = 1000
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "GPS Serial Port:"
        '
        'cmbGPSSerialPort
        '
        Me.cmbGPSSerialPort.FormattingEnabled = True
        Me.cmbGPSSerialPort.Location = New System.Drawing.Point(92, 20)
        Me.cmbGPSSerialPort.Name = "cmbGPSSerialPort"
        Me.cmbGPSSerialPort.Size = New System.Drawing.Size(90, 21)
        Me.cmbGPSSerialPort.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(199, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(86, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "GPS Baud Rate:"
        '
        'cmbGPSBaud
        '
        Me.cmbGPSBaud.FormattingEnabled = True
        Me.cmbGPSBaud.Location = New System.Drawing.Point(288, 20)
        Me.cmbGPSBaud.Name = "cmbGPSBaud"
        Me.cmbGPSBaud.Size = New System.Drawing.Size(90, 21)
        Me.cmbGPSBaud.TabIndex = 1
        '
        'lblGPRMC
        '
        Me.lblGPRMC.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblGPRMC.Location = New System.Drawing.Point(12, 20)
        Me.lblGPRMC.Name = "lblGPRMC"
        Me.lblGPRMC.Size = New System.Drawing.Size(430, 16)
        Me.lblGPRMC.TabIndex = 17
        Me.lblGPRMC.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStatus
        '
        Me.lblStatus.ForeColor = System.Drawing.Color.Blue
        Me.lblStatus.Location = New System.Drawing.Point(12, 46)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(430, 17)
        Me.lblStatus.TabIndex = 19
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(31, 77)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(73, 13)
        Me.Label40.TabIndex = 20
        Me.Label40.Text = "GPS Latitude:"
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(237, 77)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(82, 13)
        Me.Label39.TabIndex = 21
        Me.Label39.Text = "GPS Longitude:"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(38, 103)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(66, 13)
        Me.Label38.TabIndex = 22
        Me.Label38.Text = "GPS Speed:"
        '
        'txtGPSLatitude
        '
        Me.txtGPSLatitude.Location = New System.Drawing.Point(110, 74)
        Me.txtGPSLatitude.Name = "txtGPSLatitude"
        Me.txtGPSLatitude.ReadOnly = True
        Me.txtGPSLatitude.Size = New System.Drawing.Size(77, 20)
        Me.txtGPSLatitude.TabIndex = 23
        Me.txtGPSLatitude.TabStop = False
        Me.txtGPSLatitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtGPSLongitude
        '
        Me.txtGPSLongitude.Location = New System.Drawing.Point(318, 74)
        Me.txtGPSLongitude.Name = "txtGPSLongitude"
        Me.txtGPSLongitude.ReadOnly = True
        Me.txtGPSLongitude.Size = New System.Drawing.Size(77, 20)
        Me.txtGPSLongitude.TabIndex = 24
        Me.txtGPSLongitude.TabStop = False
        Me.txtGPSLongitude.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtGPSSpeed
        '
        Me.txtGPSSpeed.Location = New System.Drawing.Point(110, 100)
        Me.txtGPSSpeed.Name = "txtGPSSpeed"
        Me.txtGPSSpeed.ReadOnly = True
        Me.txtGPSSpeed.Size = New System.Drawing.Size(77, 20)
        Me.txtGPSSpeed.TabIndex = 25
        Me.txtGPSSpeed.TabStop = False
        Me.txtGPSSpeed.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(245, 103)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(68, 13)
        Me.Label14.TabIndex = 27
        Me.Label14.Text = "GPS Course:"
        '
        'txtGPSCourse
        '
        Me.txtGPSCourse.Location = New System.Drawing.Point(318, 100)
        Me.txtGPSCourse.Name = "txtGPSCourse"
        Me.txtGPSCourse.ReadOnly = True
        Me.txtGPSCourse.Size = New System.Drawing.Size(77, 20)
        Me.txtGPSCourse.TabIndex = 28
        Me.txtGPSCourse.TabStop = False
        Me.txtGPSCourse.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(193, 103)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(34, 13)
        Me.Label34.TabIndex = 29
        Me.Label34.Text = "Knots"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(402, 103)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(29, 13)
        Me.Label41.TabIndex = 30
        Me.Label41.Text = "True"
        '
        'grpGPSSerialPort
        '
        Me.grpGPSSerialPort.Controls.Add(Me.btnOpenConnection)
        Me.grpGPSSerialPort.Controls.Add(Me.txtIPport)
        Me.grpGPSSerialPort.Controls.Add(Me.Label46)
        Me.grpGPSSerialPort.Controls.Add(Me.txtIPaddress)
        Me.grpGPSSerialPort.Controls.Add(Me.Label45)
        Me.grpGPSSerialPort.Controls.Add(Me.cmbGPSBaud)
        Me.grpGPSSerialPort.Controls.Add(Me.Label2)
        Me.grpGPSSerialPort.Controls.Add(Me.cmbGPSSerialPort)
        Me.grpGPSSerialPort.Controls.Add(Me.Label1)
        Me.grpGPSSerialPort.Location = New System.Drawing.Point(12, 12)
        Me.grpGPSSerialPort.Name = "grpGPSSerialPort"
        Me.grpGPSSerialPort.Size = New System.Drawing.Size(453, 87)
        Me.grpGPSSerialPort.TabIndex = 1
        Me.grpGPSSerialPort.TabStop = False
        Me.grpGPSSerialPort.Text = "GPS Serial Port"
        '
        'btnOpenConnection
        '
        Me.btnOpenConnection.Location = New System.Drawing.Point(390, 36)
        Me.btnOpenConnection.Name = "btnOpenConnection"
        Me.btnOpenConnection.Size = New System.Drawing.Size(47, 22)
        Me.btnOpenConnection.TabIndex = 8
        Me.btnOpenConnection.Text = "Set"
        Me.btnOpenConnection.UseVisualStyleBackColor = True
        '
        'txtIPport
        '
        Me.txtIPport.Location = New System.Drawing.Point(288, 52)
        Me.txtIPport.Name = "txtIPport"
        Me.txtIPport.Size = New System.Drawing.Size(90, 20)
        Me.txtIPport.TabIndex = 7
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(246, 54)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(39, 13)
        Me.Label46.TabIndex = 6
        Me.Label46.Text = "IP Port"
        '
        'txtIPaddress
        '
        Me.txtIPaddress.Location = New System.Drawing.Point(92, 52)
        Me.txtIPaddress.Name = "txtIPaddress"
        Me.txtIPaddress.Size = New System.Drawing.Size(100, 20)
        Me.txtIPaddress.TabIndex = 5
        '
        'Label45
        '
        Me.Label45.AutoSize = True
        Me.Label45.Location = New System.Drawing.Point(27, 54)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(61, 13)
        Me.Label45.TabIndex = 4
        Me.Label45.Text = "IP Address:"
        '
        'grpStatus
        '
        Me.grpStatus.Controls.Add(Me.txtGridSquare)
        Me.grpStatus.Controls.Add(Me.chkUpdateGridSquareFromGPS)
        Me.grpStatus.Controls.Add(Me.Label41)
        Me.grpStatus.Controls.Add(Me.Label34)
        Me.grpStatus.Controls.Add(Me.txtGPSCourse)
        Me.grpStatus.Controls.Add(Me.Label14)
        Me.grpStatus.Controls.Add(Me.lblGPRMC)
        Me.grpStatus.Controls.Add(Me.txtGPSSpeed)
        Me.grpStatus.Controls.Add(Me.lblStatus)
        Me.grpStatus.Controls.Add(Me.txtGPSLongitude)
        Me.grpStatus.Controls.Add(Me.Label40)
        Me.grpStatus.Controls.Add(Me.txtGPSLatitude)
        Me.grpStatus.Controls.Add(Me.Label39)
        Me.grpStatus.Controls.Add(Me.Label38)
        Me.grpStatus.Location = New System.Drawing.Point(12, 108)
        Me.grpStatus.Name = "grpStatus"
        Me.grpStatus.Size = New System.Drawing.Size(453, 167)
        Me.grpStatus.TabIndex = 31
        Me.grpStatus.TabStop = False
        Me.grpStatus.Text = "GPS Status"
        '
        'txtGridSquare
        '
        Me.txtGridSquare.Location = New System.Drawing.Point(318, 130)
        Me.txtGridSquare.Name = "txtGridSquare"
        Me.txtGridSquare.ReadOnly = True
        Me.txtGridSquare.Size = New System.Drawing.Size(77, 20)
        Me.txtGridSquare.TabIndex = 32
        '
        'chkUpdateGridSquareFromGPS
        '
        Me.chkUpdateGridSquareFromGPS.AutoSize = True
        Me.chkUpdateGridSquareFromGPS.Location = New System.Drawing.Point(49, 131)
        Me.chkUpdateGridSquareFromGPS.Name = "chkUpdateGridSquareFromGPS"
        Me.chkUpdateGridSquareFromGPS.Size = New System.Drawing.Size(269, 17)
        Me.chkUpdateGridSquareFromGPS.TabIndex = 31
        Me.chkUpdateGridSquareFromGPS.Text = "Automatically update grid square from GPS position:"
        Me.chkUpdateGridSquareFromGPS.UseVisualStyleBackColor = True
        '
        'PositionReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(959, 643)
        Me.Controls.Add(Me.grpStatus)
        Me.Controls.Add(Me.grpWeatherReport)
        Me.Controls.Add(Me.grpPositionReport)
        Me.Controls.Add(Me.grpGPSSerialPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PositionReport"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "GPS / Position Report"
        Me.grpPositionReport.ResumeLayout(False)
        Me.grpPositionReport.PerformLayout()
        Me.grpWeatherReport.ResumeLayout(False)
        Me.grpWeatherReport.PerformLayout()
        Me.grpPrimarySwell.ResumeLayout(False)
        Me.grpPrimarySwell.PerformLayout()
        Me.grpWindWaves.ResumeLayout(False)
        Me.grpWindWaves.PerformLayout()
        Me.grpGPSSerialPort.ResumeLayout(False)
        Me.grpGPSSerialPort.PerformLayout()
        Me.grpStatus.ResumeLayout(False)
        Me.grpStatus.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpPositionReport As GroupBox
    Friend WithEvents btnPost As Button
    Friend WithEvents btnWeather As Button
    Friend WithEvents Label8 As Label
    Friend WithEvents txtSpeed As TextBox
    Friend WithEvents txtLongitude As TextBox
    Friend WithEvents txtLatitude As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents grpWeatherReport As GroupBox
    Friend WithEvents txtTrend As TextBox
    Friend WithEvents txtBarometer As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents txtWindSpeed As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents txtSeaTemperature As TextBox
    Friend WithEvents txtAirTemperature As TextBox
    Friend WithEvents Label28 As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents Label30 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents txtVisibility As TextBox
    Friend WithEvents txtCloudCover As TextBox
    Friend WithEvents Label24 As Label
    Friend WithEvents Label25 As Label
    Friend WithEvents Label26 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents txtComment As TextBox
    Friend WithEvents Label32 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents txtCourse As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents grpPrimarySwell As GroupBox
    Friend WithEvents txtSwellPeriod As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label33 As Label
    Friend WithEvents txtSwellHeight As TextBox
    Friend WithEvents Label35 As Label
    Friend WithEvents Label36 As Label
    Friend WithEvents Label37 As Label
    Friend WithEvents grpWindWaves As GroupBox
    Friend WithEvents txtWavePeriod As TextBox
    Friend WithEvents Label20 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents txtWaveHeight As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents cmbWindFrom As ComboBox
    Friend WithEvents cmbSwellFrom As ComboBox
    Friend WithEvents cmbWavesFrom As ComboBox
    Friend WithEvents btnUseCurrentTime As Button
    Friend WithEvents txtDateTime As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents lblLastReport As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnCopyGPSData As Button
    Friend WithEvents Label42 As Label
    Friend WithEvents tmrUpdate As Timer
    Friend WithEvents Label1 As Label
    Friend WithEvents cmbGPSSerialPort As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbGPSBaud As ComboBox
    Friend WithEvents lblGPRMC As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents Label40 As Label
    Friend WithEvents Label39 As Label
    Friend WithEvents Label38 As Label
    Friend WithEvents txtGPSLatitude As TextBox
    Friend WithEvents txtGPSLongitude As TextBox
    Friend WithEvents txtGPSSpeed As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents txtGPSCourse As TextBox
    Friend WithEvents Label34 As Label
    Friend WithEvents Label41 As Label
    Friend WithEvents grpGPSSerialPort As GroupBox
    Friend WithEvents grpStatus As GroupBox
    Friend WithEvents txtGridSquare As TextBox
    Friend WithEvents chkUpdateGridSquareFromGPS As CheckBox
    Friend WithEvents Label44 As Label
    Friend WithEvents btnUseMGRS As Button
    Friend WithEvents txtMGRS As TextBox
    Friend WithEvents Label43 As Label
    Friend WithEvents chkUsePositionReportLocation As CheckBox
    Friend WithEvents txtIPport As TextBox
    Friend WithEvents Label46 As Label
    Friend WithEvents txtIPaddress As TextBox
    Friend WithEvents Label45 As Label
    Friend WithEvents btnOpenConnection As Button
End Class

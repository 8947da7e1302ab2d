<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapRegion
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MapRegion))
        Me.pnlMap = New System.Windows.Forms.Panel()
        Me.pbMapImage = New System.Windows.Forms.PictureBox()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btnZoomIn = New System.Windows.Forms.ToolStripButton()
        Me.btnZoomOut = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.txtLatitude = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.txtLongitude = New System.Windows.Forms.ToolStripTextBox()
        Me.pnlControls = New System.Windows.Forms.Panel()
        Me.grpResolution = New System.Windows.Forms.GroupBox()
        Me.lblResolutionDegrees = New System.Windows.Forms.Label()
        Me.updnResolution = New System.Windows.Forms.NumericUpDown()
        Me.grpForecast = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtTimeOfDay = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbForecastHours = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbForecastDays = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.txtFileSize = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnPostRequest = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkItemRain = New System.Windows.Forms.CheckBox()
        Me.chkItemWaves = New System.Windows.Forms.CheckBox()
        Me.chkItemTMP500 = New System.Windows.Forms.CheckBox()
        Me.chkItemSFCTMP = New System.Windows.Forms.CheckBox()
        Me.chkItemHGT500 = New System.Windows.Forms.CheckBox()
        Me.chkItemWind = New System.Windows.Forms.CheckBox()
        Me.chkItemPRMSL = New System.Windows.Forms.CheckBox()
        Me.grpSelectedRegionCoordinates = New System.Windows.Forms.GroupBox()
        Me.txtSelBottom = New System.Windows.Forms.TextBox()
        Me.txtSelTop = New System.Windows.Forms.TextBox()
        Me.txtSelRight = New System.Windows.Forms.TextBox()
        Me.txtSelLeft = New System.Windows.Forms.TextBox()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel3 = New System.Windows.Forms.ToolStripLabel()
        Me.cmbGRIBtype = New System.Windows.Forms.ToolStripComboBox()
        Me.chkItemLFTX = New System.Windows.Forms.CheckBox()
        Me.pnlMap.SuspendLayout()
        CType(Me.pbMapImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.pnlControls.SuspendLayout()
        Me.grpResolution.SuspendLayout()
        CType(Me.updnResolution, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpForecast.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.grpSelectedRegionCoordinates.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMap
        '
        Me.pnlMap.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.pnlMap.Controls.Add(Me.pbMapImage)
        Me.pnlMap.Location = New System.Drawing.Point(0, 28)
        Me.pnlMap.Name = "pnlMap"
        Me.pnlMap.Size = New System.Drawing.Size(787, 268)
        Me.pnlMap.TabIndex = 0
        '
        'pbMapImage
        '
        Me.pbMapImage.Image = CType(resources.GetObject("pbMapImage.Image"), System.Drawing.Image)
        Me.pbMapImage.Location = New System.Drawing.Point(0, 0)
        Me.pbMapImage.Name = "pbMapImage"
        Me.pbMapImage.Size = New System.Drawing.Size(192, 152)
        Me.pbMapImage.TabIndex = 0
        Me.pbMapImage.TabStop = False
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnZoomIn, Me.btnZoomOut, Me.ToolStripSeparator1, Me.ToolStripLabel1, Me.txtLatitude, Me.ToolStripLabel2, Me.txtLongitude, Me.ToolStripSeparator2, Me.ToolStripLabel3, Me.cmbGRIBtype})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(787, 25)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btnZoomIn
        '
        Me.btnZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnZoomIn.Image = CType(resources.GetObject("btnZoomIn.Image"), System.Drawing.Image)
        Me.btnZoomIn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnZoomIn.Name = "btnZoomIn"
        Me.btnZoomIn.Size = New System.Drawing.Size(58, 22)
        Me.btnZoomIn.Text = "Zoom-in"
        '
        'btnZoomOut
        '
        Me.btnZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnZoomOut.Image = CType(resources.GetObject("btnZoomOut.Image"), System.Drawing.Image)
        Me.btnZoomOut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnZoomOut.Name = "btnZoomOut"
        Me.btnZoomOut.Size = New System.Drawing.Size(66, 22)
        Me.btnZoomOut.Text = "Zoom-out"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(26, 22)
        Me.ToolStripLabel1.Text = "Lat:"
        '
        'txtLatitude
        '
        Me.txtLatitude.Name = "txtLatitude"
        Me.txtLatitude.Size = New System.Drawing.Size(65, 25)
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Size = New System.Drawing.Size(30, 22)
        Me.ToolStripLabel2.Text = "Lon:"
        '
        'txtLongitude
        '
        Me.txtLongitude.Name = "txtLongitude"
        Me.txtLongitude.Size = New System.Drawing.Size(65, 25)
        '
        'pnlControls
        '
        Me.pnlControls.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlControls.Controls.Add(Me.grpResolution)
        Me.pnlControls.Controls.Add(Me.grpForecast)
        Me.pnlControls.Controls.Add(Me.GroupBox3)
        Me.pnlControls.Controls.Add(Me.GroupBox2)
        Me.pnlControls.Controls.Add(Me.grpSelectedRegionCoordinates)
        Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlControls.Location = New System.Drawing.Point(0, 292)
        Me.pnlControls.MaximumSize = New System.Drawing.Size(0, 150)
        Me.pnlControls.Name = "pnlControls"
        Me.pnlControls.Size = New System.Drawing.Size(787, 150)
        Me.pnlControls.TabIndex = 2
        '
        'grpResolution
        '
        Me.grpResolution.Controls.Add(Me.lblResolutionDegrees)
        Me.grpResolution.Controls.Add(Me.updnResolution)
        Me.grpResolution.Location = New System.Drawing.Point(426, 92)
        Me.grpResolution.Name = "grpResolution"
        Me.grpResolution.Size = New System.Drawing.Size(161, 46)
        Me.grpResolution.TabIndex = 29
        Me.grpResolution.TabStop = False
        Me.grpResolution.Text = "Resolution"
        '
        'lblResolutionDegrees
        '
        Me.lblResolutionDegrees.AutoSize = True
        Me.lblResolutionDegrees.Location = New System.Drawing.Point(82, 20)
        Me.lblResolutionDegrees.Name = "lblResolutionDegrees"
        Me.lblResolutionDegrees.Size = New System.Drawing.Size(45, 13)
        Me.lblResolutionDegrees.TabIndex = 1
        Me.lblResolutionDegrees.Text = "degrees"
        '
        'updnResolution
        '
        Me.updnResolution.Location = New System.Drawing.Point(30, 17)
        Me.updnResolution.Name = "updnResolution"
        Me.updnResolution.Size = New System.Drawing.Size(47, 20)
        Me.updnResolution.TabIndex = 0
        '
        'grpForecast
        '
        Me.grpForecast.Controls.Add(Me.Label6)
        Me.grpForecast.Controls.Add(Me.txtTimeOfDay)
        Me.grpForecast.Controls.Add(Me.Label5)
        Me.grpForecast.Controls.Add(Me.cmbForecastHours)
        Me.grpForecast.Controls.Add(Me.Label4)
        Me.grpForecast.Controls.Add(Me.cmbForecastDays)
        Me.grpForecast.Controls.Add(Me.Label3)
        Me.grpForecast.Location = New System.Drawing.Point(426, 10)
        Me.grpForecast.Name = "grpForecast"
        Me.grpForecast.Size = New System.Drawing.Size(161, 76)
        Me.grpForecast.TabIndex = 25
        Me.grpForecast.TabStop = False
        Me.grpForecast.Text = "Forecast"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(122, 55)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(29, 13)
        Me.Label6.TabIndex = 27
        Me.Label6.Text = "UTC"
        '
        'txtTimeOfDay
        '
        Me.txtTimeOfDay.Location = New System.Drawing.Point(72, 51)
        Me.txtTimeOfDay.Name = "txtTimeOfDay"
        Me.txtTimeOfDay.Size = New System.Drawing.Size(47, 20)
        Me.txtTimeOfDay.TabIndex = 26
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 53)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 13)
        Me.Label5.TabIndex = 25
        Me.Label5.Text = "Time of day:"
        '
        'cmbForecastHours
        '
        Me.cmbForecastHours.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbForecastHours.FormattingEnabled = True
        Me.cmbForecastHours.Items.AddRange(New Object() {"1", "2", "3", "4", "6", "12", "24"})
        Me.cmbForecastHours.Location = New System.Drawing.Point(116, 19)
        Me.cmbForecastHours.Name = "cmbForecastHours"
        Me.cmbForecastHours.Size = New System.Drawing.Size(39, 21)
        Me.cmbForecastHours.TabIndex = 24
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(79, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "Hours:"
        '
        'cmbForecastDays
        '
        Me.cmbForecastDays.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbForecastDays.FormattingEnabled = True
        Me.cmbForecastDays.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7"})
        Me.cmbForecastDays.Location = New System.Drawing.Point(40, 19)
        Me.cmbForecastDays.Name = "cmbForecastDays"
        Me.cmbForecastDays.Size = New System.Drawing.Size(33, 21)
        Me.cmbForecastDays.TabIndex = 22
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 23)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(34, 13)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Days:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtFileSize)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.btnCancel)
        Me.GroupBox3.Controls.Add(Me.btnPostRequest)
        Me.GroupBox3.Location = New System.Drawing.Point(603, 10)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(157, 128)
        Me.GroupBox3.TabIndex = 20
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Action"
        '
        'txtFileSize
        '
        Me.txtFileSize.Location = New System.Drawing.Point(81, 96)
        Me.txtFileSize.Name = "txtFileSize"
        Me.txtFileSize.ReadOnly = True
        Me.txtFileSize.Size = New System.Drawing.Size(46, 20)
        Me.txtFileSize.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 100)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "File size (kb):"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(21, 61)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 21)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnPostRequest
        '
        Me.btnPostRequest.Location = New System.Drawing.Point(21, 24)
        Me.btnPostRequest.Name = "btnPostRequest"
        Me.btnPostRequest.Size = New System.Drawing.Size(90, 21)
        Me.btnPostRequest.TabIndex = 18
        Me.btnPostRequest.Text = "Post Request"
        Me.btnPostRequest.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkItemLFTX)
        Me.GroupBox2.Controls.Add(Me.chkItemRain)
        Me.GroupBox2.Controls.Add(Me.chkItemWaves)
        Me.GroupBox2.Controls.Add(Me.chkItemTMP500)
        Me.GroupBox2.Controls.Add(Me.chkItemSFCTMP)
        Me.GroupBox2.Controls.Add(Me.chkItemHGT500)
        Me.GroupBox2.Controls.Add(Me.chkItemWind)
        Me.GroupBox2.Controls.Add(Me.chkItemPRMSL)
        Me.GroupBox2.Location = New System.Drawing.Point(242, 10)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(165, 106)
        Me.GroupBox2.TabIndex = 17
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Information"
        '
        'chkItemRain
        '
        Me.chkItemRain.AutoSize = True
        Me.chkItemRain.Location = New System.Drawing.Point(16, 54)
        Me.chkItemRain.Name = "chkItemRain"
        Me.chkItemRain.Size = New System.Drawing.Size(48, 17)
        Me.chkItemRain.TabIndex = 16
        Me.chkItemRain.Text = "Rain"
        Me.chkItemRain.UseVisualStyleBackColor = True
        '
        'chkItemWaves
        '
        Me.chkItemWaves.AutoSize = True
        Me.chkItemWaves.Location = New System.Drawing.Point(16, 37)
        Me.chkItemWaves.Name = "chkItemWaves"
        Me.chkItemWaves.Size = New System.Drawing.Size(60, 17)
        Me.chkItemWaves.TabIndex = 15
        Me.chkItemWaves.Text = "Waves"
        Me.chkItemWaves.UseVisualStyleBackColor = True
        '
        'chkItemTMP500
        '
        Me.chkItemTMP500.AutoSize = True
        Me.chkItemTMP500.Location = New System.Drawing.Point(89, 54)
        Me.chkItemTMP500.Name = "chkItemTMP500"
        Me.chkItemTMP500.Size = New System.Drawing.Size(67, 17)
        Me.chkItemTMP500.TabIndex = 14
        Me.chkItemTMP500.Text = "TMP500"
        Me.chkItemTMP500.UseVisualStyleBackColor = True
        '
        'chkItemSFCTMP
        '
        Me.chkItemSFCTMP.AutoSize = True
        Me.chkItemSFCTMP.Location = New System.Drawing.Point(89, 37)
        Me.chkItemSFCTMP.Name = "chkItemSFCTMP"
        Me.chkItemSFCTMP.Size = New System.Drawing.Size(69, 17)
        Me.chkItemSFCTMP.TabIndex = 13
        Me.chkItemSFCTMP.Text = "SFCTMP"
        Me.chkItemSFCTMP.UseVisualStyleBackColor = True
        '
        'chkItemHGT500
        '
        Me.chkItemHGT500.AutoSize = True
        Me.chkItemHGT500.Location = New System.Drawing.Point(89, 20)
        Me.chkItemHGT500.Name = "chkItemHGT500"
        Me.chkItemHGT500.Size = New System.Drawing.Size(67, 17)
        Me.chkItemHGT500.TabIndex = 12
        Me.chkItemHGT500.Text = "HGT500"
        Me.chkItemHGT500.UseVisualStyleBackColor = True
        '
        'chkItemWind
        '
        Me.chkItemWind.AutoSize = True
        Me.chkItemWind.Location = New System.Drawing.Point(16, 20)
        Me.chkItemWind.Name = "chkItemWind"
        Me.chkItemWind.Size = New System.Drawing.Size(51, 17)
        Me.chkItemWind.TabIndex = 11
        Me.chkItemWind.Text = "Wind"
        Me.chkItemWind.UseVisualStyleBackColor = True
        '
        'chkItemPRMSL
        '
        Me.chkItemPRMSL.AutoSize = True
        Me.chkItemPRMSL.Location = New System.Drawing.Point(16, 71)
        Me.chkItemPRMSL.Name = "chkItemPRMSL"
        Me.chkItemPRMSL.Size = New System.Drawing.Size(63, 17)
        Me.chkItemPRMSL.TabIndex = 10
        Me.chkItemPRMSL.Text = "PRMSL"
        Me.chkItemPRMSL.UseVisualStyleBackColor = True
        '
        'grpSelectedRegionCoordinates
        '
        Me.grpSelectedRegionCoordinates.Controls.Add(Me.txtSelBottom)
        Me.grpSelectedRegionCoordinates.Controls.Add(Me.txtSelTop)
        Me.grpSelectedRegionCoordinates.Controls.Add(Me.txtSelRight)
        Me.grpSelectedRegionCoordinates.Controls.Add(Me.txtSelLeft)
        Me.grpSelectedRegionCoordinates.Location = New System.Drawing.Point(15, 10)
        Me.grpSelectedRegionCoordinates.Name = "grpSelectedRegionCoordinates"
        Me.grpSelectedRegionCoordinates.Size = New System.Drawing.Size(212, 106)
        Me.grpSelectedRegionCoordinates.TabIndex = 4
        Me.grpSelectedRegionCoordinates.TabStop = False
        Me.grpSelectedRegionCoordinates.Text = "Selected GRIB Region"
        '
        'txtSelBottom
        '
        Me.txtSelBottom.Location = New System.Drawing.Point(72, 70)
        Me.txtSelBottom.Name = "txtSelBottom"
        Me.txtSelBottom.ReadOnly = True
        Me.txtSelBottom.Size = New System.Drawing.Size(65, 20)
        Me.txtSelBottom.TabIndex = 3
        '
        'txtSelTop
        '
        Me.txtSelTop.Location = New System.Drawing.Point(72, 22)
        Me.txtSelTop.Name = "txtSelTop"
        Me.txtSelTop.ReadOnly = True
        Me.txtSelTop.Size = New System.Drawing.Size(65, 20)
        Me.txtSelTop.TabIndex = 2
        '
        'txtSelRight
        '
        Me.txtSelRight.Location = New System.Drawing.Point(121, 44)
        Me.txtSelRight.Name = "txtSelRight"
        Me.txtSelRight.ReadOnly = True
        Me.txtSelRight.Size = New System.Drawing.Size(65, 20)
        Me.txtSelRight.TabIndex = 1
        '
        'txtSelLeft
        '
        Me.txtSelLeft.Location = New System.Drawing.Point(21, 44)
        Me.txtSelLeft.Name = "txtSelLeft"
        Me.txtSelLeft.ReadOnly = True
        Me.txtSelLeft.Size = New System.Drawing.Size(65, 20)
        Me.txtSelLeft.TabIndex = 0
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel3
        '
        Me.ToolStripLabel3.Name = "ToolStripLabel3"
        Me.ToolStripLabel3.Size = New System.Drawing.Size(77, 22)
        Me.ToolStripLabel3.Text = "Type of GRIB:"
        '
        'cmbGRIBtype
        '
        Me.cmbGRIBtype.AutoCompleteCustomSource.AddRange(New String() {"Area", "Spot"})
        Me.cmbGRIBtype.DropDownWidth = 80
        Me.cmbGRIBtype.Items.AddRange(New Object() {"Area", "Spot"})
        Me.cmbGRIBtype.Name = "cmbGRIBtype"
        Me.cmbGRIBtype.Size = New System.Drawing.Size(75, 25)
        '
        'chkItemLFTX
        '
        Me.chkItemLFTX.AutoSize = True
        Me.chkItemLFTX.Location = New System.Drawing.Point(89, 71)
        Me.chkItemLFTX.Name = "chkItemLFTX"
        Me.chkItemLFTX.Size = New System.Drawing.Size(52, 17)
        Me.chkItemLFTX.TabIndex = 17
        Me.chkItemLFTX.Text = "LFTX"
        Me.chkItemLFTX.UseVisualStyleBackColor = True
        '
        'MapRegion
        '
        Me.AcceptButton = Me.btnPostRequest
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(787, 442)
        Me.Controls.Add(Me.pnlControls)
        Me.Controls.Add(Me.pnlMap)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "MapRegion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Map Region and Options for GRIB File"
        Me.pnlMap.ResumeLayout(False)
        CType(Me.pbMapImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.pnlControls.ResumeLayout(False)
        Me.grpResolution.ResumeLayout(False)
        Me.grpResolution.PerformLayout()
        CType(Me.updnResolution, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpForecast.ResumeLayout(False)
        Me.grpForecast.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.grpSelectedRegionCoordinates.ResumeLayout(False)
        Me.grpSelectedRegionCoordinates.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlMap As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnZoomIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnZoomOut As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtLatitude As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripLabel2 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtLongitude As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents pnlControls As System.Windows.Forms.Panel
    Friend WithEvents grpSelectedRegionCoordinates As System.Windows.Forms.GroupBox
    Friend WithEvents txtSelBottom As System.Windows.Forms.TextBox
    Friend WithEvents txtSelTop As System.Windows.Forms.TextBox
    Friend WithEvents txtSelRight As System.Windows.Forms.TextBox
    Friend WithEvents txtSelLeft As System.Windows.Forms.TextBox
    Friend WithEvents chkItemHGT500 As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemWind As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemPRMSL As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkItemRain As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemWaves As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemTMP500 As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemSFCTMP As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnPostRequest As System.Windows.Forms.Button
    Friend WithEvents grpResolution As System.Windows.Forms.GroupBox
    Friend WithEvents grpForecast As System.Windows.Forms.GroupBox
    Friend WithEvents cmbForecastHours As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbForecastDays As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents txtFileSize As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents updnResolution As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblResolutionDegrees As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtTimeOfDay As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel3 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbGRIBtype As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents chkItemLFTX As System.Windows.Forms.CheckBox
    Friend WithEvents pbMapImage As System.Windows.Forms.PictureBox
End Class

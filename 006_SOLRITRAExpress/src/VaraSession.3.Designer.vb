Partial Class VaraSession
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VaraSession))
        Me.mnuChannel = New System.Windows.Forms.MenuStrip()
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuCenterFrequency = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtCenterFrequency = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuDial = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtDialFrequency = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtBandwidth = New System.Windows.Forms.ToolStripComboBox()
        Me.lblBearing = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtBearing = New System.Windows.Forms.ToolStripTextBox()
        Me.lblQuality = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtQuality = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuVara = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTNCSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRadioSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBestChannelSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoPollingSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAutoPollingSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForecast = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBestChan = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutomaticConnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNextChan = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbort = New System.Windows.Forms.ToolStripMenuItem()
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblBusy = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblProgress = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblTune = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblChannelScan = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblAutoConnect = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtVaraSession = New System.Windows.Forms.TextBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.pbTransfer = New System.Windows.Forms.ProgressBar()
        Me.mnuFavorites = New System.Windows.Forms.MenuStrip()
        Me.lblFavoriteChannels = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbFavoriteChannels = New System.Windows.Forms.ToolStripComboBox()
        Me.btnSelectFavorite = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAddToFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRemoveFromFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrAutoPoll = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartAutoConnect = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.lblDistance = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtDistance = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuChannel.SuspendLayout()
        Me.mnuVara.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.mnuFavorites.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.mnuCenterFrequency, Me.txtCenterFrequency, Me.mnuDial, Me.txtDialFrequency, Me.ToolStripMenuItem2, Me.txtBandwidth, Me.lblQuality, Me.txtQuality, Me.lblBearing, Me.txtBearing, Me.lblDistance, Me.txtDistance})
        Me.mnuChannel.Location = New System.Drawing.Point(0, 24)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(834, 27)
        Me.mnuChannel.TabIndex = 0
        '
        'txtRemoteCallsign
        '
        Me.txtRemoteCallsign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRemoteCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRemoteCallsign.Name = "txtRemoteCallsign"
        Me.txtRemoteCallsign.Size = New System.Drawing.Size(100, 23)
        Me.txtRemoteCallsign.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuCenterFrequency
        '
        Me.mnuCenterFrequency.Name = "mnuCenterFrequency"
        Me.mnuCenterFrequency.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuCenterFrequency.Size = New System.Drawing.Size(86, 23)
        Me.mnuCenterFrequency.Text = "   Center Freq:"
        Me.mnuCenterFrequency.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtCenterFrequency
        '
        Me.txtCenterFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCenterFrequency.Margin = New System.Windows.Forms.Padding(0)
        Me.txtCenterFrequency.Name = "txtCenterFrequency"
        Me.txtCenterFrequency.Size = New System.Drawing.Size(70, 23)
        Me.txtCenterFrequency.Text = "0.000"
        Me.txtCenterFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuDial
        '
        Me.mnuDial.Name = "mnuDial"
        Me.mnuDial.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuDial.Size = New System.Drawing.Size(71, 23)
        Me.mnuDial.Text = "   Dial Freq:"
        Me.mnuDial.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDialFrequency
        '
        Me.txtDialFrequency.BackColor = System.Drawing.SystemColors.Window
        Me.txtDialFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDialFrequency.Margin = New System.Windows.Forms.Padding(0)
        Me.txtDialFrequency.Name = "txtDialFrequency"
        Me.txtDialFrequency.Size = New System.Drawing.Size(70, 23)
        Me.txtDialFrequency.Text = "0.000"
        Me.txtDialFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(79, 23)
        Me.ToolStripMenuItem2.Text = "Bandwidth:"
        '
        'txtBandwidth
        '
        Me.txtBandwidth.AutoSize = False
        Me.txtBandwidth.DropDownWidth = 40
        Me.txtBandwidth.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.txtBandwidth.Items.AddRange(New Object() {"2750", "2300", "500"})
        Me.txtBandwidth.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.txtBandwidth.Name = "txtBandwidth"
        Me.txtBandwidth.Size = New System.Drawing.Size(48, 23)
        '
        'lblBearing
        '
        Me.lblBearing.Name = "lblBearing"
        Me.lblBearing.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBearing.Size = New System.Drawing.Size(56, 23)
        Me.lblBearing.Text = "Bearing:"
        Me.lblBearing.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtBearing
        '
        Me.txtBearing.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBearing.Margin = New System.Windows.Forms.Padding(0)
        Me.txtBearing.Name = "txtBearing"
        Me.txtBearing.Size = New System.Drawing.Size(30, 23)
        Me.txtBearing.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblQuality
        '
        Me.lblQuality.Name = "lblQuality"
        Me.lblQuality.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.lblQuality.Size = New System.Drawing.Size(56, 23)
        Me.lblQuality.Text = "Quality:"
        '
        'txtQuality
        '
        Me.txtQuality.AutoSize = False
        Me.txtQuality.BackColor = System.Drawing.SystemColors.Window
        Me.txtQuality.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtQuality.Margin = New System.Windows.Forms.Padding(0)
        Me.txtQuality.Name = "txtQuality"
        Me.txtQuality.ReadOnly = True
        Me.txtQuality.Size = New System.Drawing.Size(26, 23)
        Me.txtQuality.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuVara
        '
        Me.mnuVara.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuVara.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuChannelSelection, Me.mnuMap, Me.mnuForecast, Me.mnuBestChan, Me.mnuAutomaticConnection, Me.mnuNextChan, Me.mnuStart, Me.mnuStop, Me.mnuAbort})
        Me.mnuVara.Location = New System.Drawing.Point(0, 0)
        Me.mnuVara.Name = "mnuVara"
        Me.mnuVara.Size = New System.Drawing.Size(834, 24)
        Me.mnuVara.TabIndex = 1
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTNCSetup, Me.mnuRadioSetup, Me.ToolStripSeparator1, Me.mnuBestChannelSetup, Me.mnuAutoPollingSeparator, Me.mnuAutoPollingSetup})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(58, 20)
        Me.mnuSetup.Text = "Settings"
        '
        'mnuTNCSetup
        '
        Me.mnuTNCSetup.Name = "mnuTNCSetup"
        Me.mnuTNCSetup.Size = New System.Drawing.Size(181, 22)
        Me.mnuTNCSetup.Text = "Vara TNC Setup"
        '
        'mnuRadioSetup
        '
        Me.mnuRadioSetup.Name = "mnuRadioSetup"
        Me.mnuRadioSetup.Size = New System.Drawing.Size(181, 22)
        Me.mnuRadioSetup.Text = "Radio Setup"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(178, 6)
        '
        'mnuBestChannelSetup
        '
        Me.mnuBestChannelSetup.Name = "mnuBestChannelSetup"
        Me.mnuBestChannelSetup.Size = New System.Drawing.Size(181, 22)
        Me.mnuBestChannelSetup.Text = "Auto-connect setup..."
        '
        'mnuAutoPollingSeparator
        '
        Me.mnuAutoPollingSeparator.Name = "mnuAutoPollingSeparator"
        Me.mnuAutoPollingSeparator.Size = New System.Drawing.Size(178, 6)
        '
        'mnuAutoPollingSetup
        '
        Me.mnuAutoPollingSetup.Name = "mnuAutoPollingSetup"
        Me.mnuAutoPollingSetup.Size = New System.Drawing.Size(181, 22)
        Me.mnuAutoPollingSetup.Text = "Auto-Polling setup..."
        '
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuChannelSelection.Size = New System.Drawing.Size(98, 20)
        Me.mnuChannelSelection.Text = "Channel Selection"
        '
        'mnuMap
        '
        Me.mnuMap.Name = "mnuMap"
        Me.mnuMap.Size = New System.Drawing.Size(39, 20)
        Me.mnuMap.Text = "Map"
        '
        'mnuForecast
        '
        Me.mnuForecast.Name = "mnuForecast"
        Me.mnuForecast.Size = New System.Drawing.Size(61, 20)
        Me.mnuForecast.Text = "Forecast"
        '
        'mnuBestChan
        '
        Me.mnuBestChan.Name = "mnuBestChan"
        Me.mnuBestChan.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuBestChan.Size = New System.Drawing.Size(64, 20)
        Me.mnuBestChan.Text = "Best chan."
        Me.mnuBestChan.Visible = False
        '
        'mnuAutomaticConnection
        '
        Me.mnuAutomaticConnection.Enabled = False
        Me.mnuAutomaticConnection.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuAutomaticConnection.Name = "mnuAutomaticConnection"
        Me.mnuAutomaticConnection.Size = New System.Drawing.Size(96, 20)
        Me.mnuAutomaticConnection.Text = "Auto-connect"
        '
        'mnuNextChan
        '
        Me.mnuNextChan.Enabled = False
        Me.mnuNextChan.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuNextChan.Name = "mnuNextChan"
        Me.mnuNextChan.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuNextChan.Size = New System.Drawing.Size(72, 20)
        Me.mnuNextChan.Text = "Next chan."
        '
        'mnuStart
        '
        Me.mnuStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuStart.Size = New System.Drawing.Size(44, 20)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuStop.Size = New System.Drawing.Size(41, 20)
        Me.mnuStop.Text = "Stop"
        '
        'mnuAbort
        '
        Me.mnuAbort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuAbort.Size = New System.Drawing.Size(47, 20)
        Me.mnuAbort.Text = "Abort"
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblBusy, Me.lblProgress, Me.lblTune, Me.lblStatus, Me.lblChannelScan, Me.lblAutoConnect})
        Me.barStatus.Location = New System.Drawing.Point(0, 78)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(834, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 2
        Me.barStatus.Text = "Status Label"
        '
        'lblBusy
        '
        Me.lblBusy.BackColor = System.Drawing.Color.Green
        Me.lblBusy.ForeColor = System.Drawing.Color.White
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(76, 17)
        Me.lblBusy.Text = "Channel Free"
        '
        'lblProgress
        '
        Me.lblProgress.Margin = New System.Windows.Forms.Padding(3, 3, 0, 2)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblProgress.Size = New System.Drawing.Size(145, 17)
        Me.lblProgress.Text = "In: 0/0  Out: 0/0  BPM: 0/0"
        '
        'lblTune
        '
        Me.lblTune.Name = "lblTune"
        Me.lblTune.Size = New System.Drawing.Size(0, 17)
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(79, 17)
        Me.lblStatus.Text = "Disconnected"
        '
        'lblChannelScan
        '
        Me.lblChannelScan.Name = "lblChannelScan"
        Me.lblChannelScan.Size = New System.Drawing.Size(0, 17)
        '
        'lblAutoConnect
        '
        Me.lblAutoConnect.Name = "lblAutoConnect"
        Me.lblAutoConnect.Size = New System.Drawing.Size(0, 17)
        '
        'txtVaraSession
        '
        Me.txtVaraSession.BackColor = System.Drawing.SystemColors.Window
        Me.txtVaraSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtVaraSession.Location = New System.Drawing.Point(0, 110)
        Me.txtVaraSession.Multiline = True
        Me.txtVaraSession.Name = "txtVaraSession"
        Me.txtVaraSession.ReadOnly = True
        Me.txtVaraSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtVaraSession.Size = New System.Drawing.Size(834, 210)
        Me.txtVaraSession.TabIndex = 3
        Me.txtVaraSession.TabStop = False
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        '
        'pbTransfer
        '
        Me.pbTransfer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbTransfer.Location = New System.Drawing.Point(0, 100)
        Me.pbTransfer.Name = "pbTransfer"
        Me.pbTransfer.Size = New System.Drawing.Size(834, 10)
        Me.pbTransfer.TabIndex = 4
        '
        'mnuFavorites
        '
        Me.mnuFavorites.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFavoriteChannels, Me.cmbFavoriteChannels, Me.btnSelectFavorite, Me.btnAddToFavorites, Me.btnRemoveFromFavorites})
        Me.mnuFavorites.Location = New System.Drawing.Point(0, 51)
        Me.mnuFavorites.Name = "mnuFavorites"
        Me.mnuFavorites.Size = New System.Drawing.Size(834, 27)
        Me.mnuFavorites.TabIndex = 5
        Me.mnuFavorites.Text = "Favorites"
        '
        'lblFavoriteChannels
        '
        Me.lblFavoriteChannels.Name = "lblFavoriteChannels"
        Me.lblFavoriteChannels.Size = New System.Drawing.Size(69, 23)
        Me.lblFavoriteChannels.Text = "Favorites:"
        '
        'cmbFavoriteChannels
        '
        Me.cmbFavoriteChannels.Name = "cmbFavoriteChannels"
        Me.cmbFavoriteChannels.Size = New System.Drawing.Size(200, 23)
        '
        'btnSelectFavorite
        '
        Me.btnSelectFavorite.Name = "btnSelectFavorite"
        Me.btnSelectFavorite.Size = New System.Drawing.Size(50, 23)
        Me.btnSelectFavorite.Text = "Select"
        '
        'btnAddToFavorites
        '
        Me.btnAddToFavorites.Name = "btnAddToFavorites"
        Me.btnAddToFavorites.Size = New System.Drawing.Size(103, 23)
        Me.btnAddToFavorites.Text = "Add to favorites"
        '
        'btnRemoveFromFavorites
        '
        Me.btnRemoveFromFavorites.Name = "btnRemoveFromFavorites"
        Me.btnRemoveFromFavorites.Size = New System.Drawing.Size(139, 23)
        Me.btnRemoveFromFavorites.Text = "Remove from favorites"
        '
        'tmrAutoPoll
        '
        Me.tmrAutoPoll.Interval = 1000
        '
        'tmrStartAutoConnect
        '
        Me.tmrStartAutoConnect.Interval = 1000
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 10
        '
        'lblDistance
        '
        Me.lblDistance.Name = "lblDistance"
        Me.lblDistance.Size = New System.Drawing.Size(80, 23)
        Me.lblDistance.Text = "Range (km)"
        '
        'txtDistance
        '
        Me.txtDistance.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDistance.Name = "txtDistance"
        Me.txtDistance.Size = New System.Drawing.Size(40, 23)
        Me.txtDistance.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'VaraSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(834, 320)
        Me.Controls.Add(Me.txtVaraSession)
        Me.Controls.Add(Me.pbTransfer)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuFavorites)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuVara)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuChannel
        Me.MinimumSize = New System.Drawing.Size(620, 200)
        Me.Name = "VaraSession"
        Me.Text = " Vara Tortatra Session"
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.mnuVara.ResumeLayout(False)
        Me.mnuVara.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.mnuFavorites.ResumeLayout(False)
        Me.mnuFavorites.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

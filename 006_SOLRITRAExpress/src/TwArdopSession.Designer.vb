Partial Class TwArdopSession
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TwArdopSession))
        Me.mnuChannel = New System.Windows.Forms.MenuStrip()
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuCenterFrequency = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtCenterFrequency = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuDial = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtDialFrequency = New System.Windows.Forms.ToolStripTextBox()
        Me.lblBandwidth = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtBandwidth = New System.Windows.Forms.ToolStripTextBox()
        Me.cmbBandwidth = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtBearing = New System.Windows.Forms.ToolStripTextBox()
        Me.lblQuality = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtQuality = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuArdop = New SOLRITRA_Express.ActivatingMenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTNCSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRadioSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTransmitLevelTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDSPSpeedTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBestChannelSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSessionType = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForecast = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBestChan = New System.Windows.Forms.ToolStripMenuItem()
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
        Me.txtTwArdopSession = New System.Windows.Forms.TextBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.pbTransfer = New System.Windows.Forms.ProgressBar()
        Me.mnuFavorites = New System.Windows.Forms.MenuStrip()
        Me.lblFavoriteChannels = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbFavoriteChannels = New System.Windows.Forms.ToolStripComboBox()
        Me.btnSelectFavorite = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAddToFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRemoveFromFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannel.SuspendLayout()
        Me.mnuArdop.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.mnuFavorites.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.mnuCenterFrequency, Me.txtCenterFrequency, Me.mnuDial, Me.txtDialFrequency, Me.lblBandwidth, Me.txtBandwidth, Me.cmbBandwidth, Me.ToolStripMenuItem1, Me.txtBearing, Me.lblQuality, Me.txtQuality})
        Me.mnuChannel.Location = New System.Drawing.Point(0, 24)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(741, 27)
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
        Me.mnuCenterFrequency.Size = New System.Drawing.Size(120, 23)
        Me.mnuCenterFrequency.Text = "   Center Freq. (kHz):"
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
        Me.mnuDial.Size = New System.Drawing.Size(105, 23)
        Me.mnuDial.Text = "   Dial Freq. (kHz):"
        Me.mnuDial.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDialFrequency
        '
        Me.txtDialFrequency.BackColor = System.Drawing.SystemColors.Window
        Me.txtDialFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDialFrequency.Margin = New System.Windows.Forms.Padding(0)
        Me.txtDialFrequency.Name = "txtDialFrequency"
        Me.txtDialFrequency.ReadOnly = True
        Me.txtDialFrequency.Size = New System.Drawing.Size(70, 23)
        Me.txtDialFrequency.Text = "0.000"
        Me.txtDialFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblBandwidth
        '
        Me.lblBandwidth.Name = "lblBandwidth"
        Me.lblBandwidth.Size = New System.Drawing.Size(79, 23)
        Me.lblBandwidth.Text = "Bandwidth:"
        '
        'txtBandwidth
        '
        Me.txtBandwidth.AutoSize = False
        Me.txtBandwidth.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBandwidth.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.txtBandwidth.Name = "txtBandwidth"
        Me.txtBandwidth.ReadOnly = True
        Me.txtBandwidth.Size = New System.Drawing.Size(48, 23)
        Me.txtBandwidth.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmbBandwidth
        '
        Me.cmbBandwidth.AutoSize = False
        Me.cmbBandwidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBandwidth.DropDownWidth = 48
        Me.cmbBandwidth.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbBandwidth.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.cmbBandwidth.Name = "cmbBandwidth"
        Me.cmbBandwidth.Size = New System.Drawing.Size(56, 23)
        Me.cmbBandwidth.Visible = False
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(56, 23)
        Me.ToolStripMenuItem1.Text = "Bearing:"
        Me.ToolStripMenuItem1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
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
        'mnuArdop
        '
        Me.mnuArdop.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuSessionType, Me.mnuChannelSelection, Me.mnuForecast, Me.mnuBestChan, Me.mnuNextChan, Me.mnuStart, Me.mnuStop, Me.mnuAbort})
        Me.mnuArdop.Location = New System.Drawing.Point(0, 0)
        Me.mnuArdop.Name = "mnuArdop"
        Me.mnuArdop.Size = New System.Drawing.Size(741, 24)
        Me.mnuArdop.TabIndex = 1
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTNCSetup, Me.mnuRadioSetup, Me.mnuTransmitLevelTest, Me.mnuDSPSpeedTest, Me.mnuBestChannelSetup})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(58, 20)
        Me.mnuSetup.Text = "Settings"
        '
        'mnuTNCSetup
        '
        Me.mnuTNCSetup.Name = "mnuTNCSetup"
        Me.mnuTNCSetup.Size = New System.Drawing.Size(177, 22)
        Me.mnuTNCSetup.Text = "Ardop TNC Setup"
        '
        'mnuRadioSetup
        '
        Me.mnuRadioSetup.Name = "mnuRadioSetup"
        Me.mnuRadioSetup.Size = New System.Drawing.Size(177, 22)
        Me.mnuRadioSetup.Text = "Radio Setup"
        '
        'mnuTransmitLevelTest
        '
        Me.mnuTransmitLevelTest.Name = "mnuTransmitLevelTest"
        Me.mnuTransmitLevelTest.Size = New System.Drawing.Size(177, 22)
        Me.mnuTransmitLevelTest.Text = "Transmit Level Test"
        '
        'mnuDSPSpeedTest
        '
        Me.mnuDSPSpeedTest.Name = "mnuDSPSpeedTest"
        Me.mnuDSPSpeedTest.Size = New System.Drawing.Size(177, 22)
        Me.mnuDSPSpeedTest.Text = "DSP Speed Test"
        '
        'mnuBestChannelSetup
        '
        Me.mnuBestChannelSetup.Name = "mnuBestChannelSetup"
        Me.mnuBestChannelSetup.Size = New System.Drawing.Size(177, 22)
        Me.mnuBestChannelSetup.Text = "Best channel setup..."
        '
        'mnuSessionType
        '
        Me.mnuSessionType.Name = "mnuSessionType"
        Me.mnuSessionType.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuSessionType.Size = New System.Drawing.Size(124, 20)
        Me.mnuSessionType.Text = "Switch to Peer-to-Peer"
        '
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuChannelSelection.Size = New System.Drawing.Size(98, 20)
        Me.mnuChannelSelection.Text = "Channel Selection"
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
        '
        'mnuNextChan
        '
        Me.mnuNextChan.Name = "mnuNextChan"
        Me.mnuNextChan.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuNextChan.Size = New System.Drawing.Size(66, 20)
        Me.mnuNextChan.Text = "Next chan."
        '
        'mnuStart
        '
        Me.mnuStart.Enabled = False
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuStart.Size = New System.Drawing.Size(44, 20)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuStop.Size = New System.Drawing.Size(41, 20)
        Me.mnuStop.Text = "Stop"
        '
        'mnuAbort
        '
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.mnuAbort.Size = New System.Drawing.Size(47, 20)
        Me.mnuAbort.Text = "Abort"
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblBusy, Me.lblProgress, Me.lblTune, Me.lblStatus, Me.lblChannelScan})
        Me.barStatus.Location = New System.Drawing.Point(0, 78)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(741, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 2
        Me.barStatus.Text = "Status Label"
        '
        'lblBusy
        '
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(76, 17)
        Me.lblBusy.Text = "Channel Free"
        '
        'lblProgress
        '
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(143, 17)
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
        'txtTwArdopSession
        '
        Me.txtTwArdopSession.BackColor = System.Drawing.SystemColors.Window
        Me.txtTwArdopSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTwArdopSession.Location = New System.Drawing.Point(0, 110)
        Me.txtTwArdopSession.Multiline = True
        Me.txtTwArdopSession.Name = "txtTwArdopSession"
        Me.txtTwArdopSession.ReadOnly = True
        Me.txtTwArdopSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTwArdopSession.Size = New System.Drawing.Size(741, 210)
        Me.txtTwArdopSession.TabIndex = 3
        Me.txtTwArdopSession.TabStop = False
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
        Me.pbTransfer.Size = New System.Drawing.Size(741, 10)
        Me.pbTransfer.TabIndex = 4
        '
        'mnuFavorites
        '
        Me.mnuFavorites.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFavoriteChannels, Me.cmbFavoriteChannels, Me.btnSelectFavorite, Me.btnAddToFavorites, Me.btnRemoveFromFavorites})
        Me.mnuFavorites.Location = New System.Drawing.Point(0, 51)
        Me.mnuFavorites.Name = "mnuFavorites"
        Me.mnuFavorites.Size = New System.Drawing.Size(741, 27)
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
        Me.cmbFavoriteChannels.Size = New System.Drawing.Size(180, 23)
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
        'TwArdopSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(741, 320)
        Me.Controls.Add(Me.txtTwArdopSession)
        Me.Controls.Add(Me.pbTransfer)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuFavorites)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuArdop)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuArdop
        Me.MinimumSize = New System.Drawing.Size(620, 200)
        Me.Name = "TwArdopSession"
        Me.Text = "Timewave PK-Link Tortatra Session"
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.mnuArdop.ResumeLayout(False)
        Me.mnuArdop.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.mnuFavorites.ResumeLayout(False)
        Me.mnuFavorites.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuChannel As MenuStrip
    Friend WithEvents mnuArdop As ActivatingMenuStrip
    Friend WithEvents txtRemoteCallsign As ToolStripTextBox
    Friend WithEvents txtCenterFrequency As ToolStripTextBox
    Friend WithEvents txtDialFrequency As ToolStripTextBox
    Friend WithEvents lblBandwidth As ToolStripMenuItem
    Friend WithEvents txtBandwidth As ToolStripTextBox
    Friend WithEvents cmbBandwidth As ToolStripComboBox
    Friend WithEvents mnuStart As ToolStripMenuItem
    Friend WithEvents mnuStop As ToolStripMenuItem
    Friend WithEvents mnuChannelSelection As ToolStripMenuItem
    Friend WithEvents barStatus As StatusStrip
    Friend WithEvents mnuCenterFrequency As ToolStripMenuItem
    Friend WithEvents mnuDial As ToolStripMenuItem
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents mnuSetup As ToolStripMenuItem
    Friend WithEvents txtTwArdopSession As TextBox
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents tmrPoll As Timer
    Friend WithEvents lblBusy As ToolStripStatusLabel
    Friend WithEvents mnuSessionType As ToolStripMenuItem
End Class

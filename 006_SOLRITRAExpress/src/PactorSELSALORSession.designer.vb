Partial Class PactorSELSALORSession
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PactorSELSALORSession))
        Me.mnuPactor = New SOLRITRA_Express.ActivatingMenuStrip
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTNCSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRadioSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuBestChannelSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuAutoConnect = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAutoPolling = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAutoPollingSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuPSKTransmitLevelText = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFSKTransmitLevelTest = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSessionType = New System.Windows.Forms.ToolStripComboBox
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMap = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuForecast = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBestChan = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAES = New System.Windows.Forms.ToolStripComboBox
        Me.mnuAutomaticConnection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuNextChan = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAbort = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChannel = New System.Windows.Forms.MenuStrip
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox
        Me.mnuCenterFrequency = New System.Windows.Forms.ToolStripMenuItem
        Me.txtCenterFrequency = New System.Windows.Forms.ToolStripTextBox
        Me.mnuDial = New System.Windows.Forms.ToolStripMenuItem
        Me.txtDialFrequency = New System.Windows.Forms.ToolStripTextBox
        Me.txtPactorLevel = New System.Windows.Forms.ToolStripTextBox
        Me.lblQuality = New System.Windows.Forms.ToolStripMenuItem
        Me.txtQuality = New System.Windows.Forms.ToolStripTextBox
        Me.mnuBearing = New System.Windows.Forms.ToolStripMenuItem
        Me.txtBearing = New System.Windows.Forms.ToolStripTextBox
        Me.mnuRange = New System.Windows.Forms.ToolStripMenuItem
        Me.txtRange = New System.Windows.Forms.ToolStripTextBox
        Me.barStatus = New System.Windows.Forms.StatusStrip
        Me.lblFree = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblBusy = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblProgress = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTune = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblDirection = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblState = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTuningError = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblSpace1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblChannelScan = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblAutoConnect = New System.Windows.Forms.ToolStripStatusLabel
        Me.txtPactorSession = New System.Windows.Forms.TextBox
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.pbTransfer = New System.Windows.Forms.ProgressBar
        Me.mnuPactorFavorites = New System.Windows.Forms.MenuStrip
        Me.lblFavoriteChannels = New System.Windows.Forms.ToolStripMenuItem
        Me.cmbFavoriteChannels = New System.Windows.Forms.ToolStripComboBox
        Me.btnSelectFavorite = New System.Windows.Forms.ToolStripMenuItem
        Me.btnAddToFavorites = New System.Windows.Forms.ToolStripMenuItem
        Me.btnRemoveFromFavorites = New System.Windows.Forms.ToolStripMenuItem
        Me.tmrAutoConnect = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartAutoConnect = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.mnuPactor.SuspendLayout()
        Me.mnuChannel.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.mnuPactorFavorites.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuPactor
        '
        Me.mnuPactor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuSessionType, Me.mnuChannelSelection, Me.mnuMap, Me.mnuForecast, Me.mnuBestChan, Me.mnuAES, Me.mnuAutomaticConnection, Me.mnuNextChan, Me.mnuStart, Me.mnuStop, Me.mnuAbort})
        Me.mnuPactor.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuPactor.Location = New System.Drawing.Point(0, 0)
        Me.mnuPactor.Name = "mnuPactor"
        Me.mnuPactor.Size = New System.Drawing.Size(884, 27)
        Me.mnuPactor.TabIndex = 2
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 19)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTNCSetup, Me.mnuRadioSetup, Me.ToolStripSeparator1, Me.mnuBestChannelSetup, Me.ToolStripSeparator2, Me.mnuAutoConnect, Me.mnuAutoPolling, Me.mnuAutoPollingSeparator, Me.mnuPSKTransmitLevelText, Me.mnuFSKTransmitLevelTest})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(61, 19)
        Me.mnuSetup.Text = "Settings"
        '
        'mnuTNCSetup
        '
        Me.mnuTNCSetup.Name = "mnuTNCSetup"
        Me.mnuTNCSetup.Size = New System.Drawing.Size(204, 22)
        Me.mnuTNCSetup.Text = "Pactor TNC Setup..."
        '
        'mnuRadioSetup
        '
        Me.mnuRadioSetup.Name = "mnuRadioSetup"
        Me.mnuRadioSetup.Size = New System.Drawing.Size(204, 22)
        Me.mnuRadioSetup.Text = "Radio Setup..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(201, 6)
        '
        'mnuBestChannelSetup
        '
        Me.mnuBestChannelSetup.Name = "mnuBestChannelSetup"
        Me.mnuBestChannelSetup.Size = New System.Drawing.Size(204, 22)
        Me.mnuBestChannelSetup.Text = "Auto connection setup..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(201, 6)
        '
        'mnuAutoConnect
        '
        Me.mnuAutoConnect.Name = "mnuAutoConnect"
        Me.mnuAutoConnect.Size = New System.Drawing.Size(204, 22)
        Me.mnuAutoConnect.Text = "AutoConnect time..."
        '
        'mnuAutoPolling
        '
        Me.mnuAutoPolling.Name = "mnuAutoPolling"
        Me.mnuAutoPolling.Size = New System.Drawing.Size(204, 22)
        Me.mnuAutoPolling.Text = "Auto polling setup..."
        '
        'mnuAutoPollingSeparator
        '
        Me.mnuAutoPollingSeparator.Name = "mnuAutoPollingSeparator"
        Me.mnuAutoPollingSeparator.Size = New System.Drawing.Size(201, 6)
        '
        'mnuPSKTransmitLevelText
        '
        Me.mnuPSKTransmitLevelText.Name = "mnuPSKTransmitLevelText"
        Me.mnuPSKTransmitLevelText.Size = New System.Drawing.Size(204, 22)
        Me.mnuPSKTransmitLevelText.Text = "PSK Transmit Level Test"
        '
        'mnuFSKTransmitLevelTest
        '
        Me.mnuFSKTransmitLevelTest.Name = "mnuFSKTransmitLevelTest"
        Me.mnuFSKTransmitLevelTest.Size = New System.Drawing.Size(204, 22)
        Me.mnuFSKTransmitLevelTest.Text = "FSK Transmit Level Test"
        '
        'mnuSessionType
        '
        Me.mnuSessionType.Items.AddRange(New Object() {"Pactor Tortatra", "Pactor P2P", "Pactor Radio-only"})
        Me.mnuSessionType.Name = "mnuSessionType"
        Me.mnuSessionType.Size = New System.Drawing.Size(121, 23)
        '
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Padding = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.mnuChannelSelection.Size = New System.Drawing.Size(61, 19)
        Me.mnuChannelSelection.Text = "Channel"
        '
        'mnuMap
        '
        Me.mnuMap.Name = "mnuMap"
        Me.mnuMap.Size = New System.Drawing.Size(43, 19)
        Me.mnuMap.Text = "Map"
        '
        'mnuForecast
        '
        Me.mnuForecast.Name = "mnuForecast"
        Me.mnuForecast.Size = New System.Drawing.Size(63, 19)
        Me.mnuForecast.Text = "Forecast"
        '
        'mnuBestChan
        '
        Me.mnuBestChan.Name = "mnuBestChan"
        Me.mnuBestChan.Padding = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.mnuBestChan.Size = New System.Drawing.Size(71, 19)
        Me.mnuBestChan.Text = "Best chan."
        Me.mnuBestChan.Visible = False
        '
        'mnuAES
        '
        Me.mnuAES.Items.AddRange(New Object() {"AES Off", "AES On"})
        Me.mnuAES.Name = "mnuAES"
        Me.mnuAES.Size = New System.Drawing.Size(75, 23)
        Me.mnuAES.Text = "AES Off"
        '
        'mnuAutomaticConnection
        '
        Me.mnuAutomaticConnection.Enabled = False
        Me.mnuAutomaticConnection.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuAutomaticConnection.Name = "mnuAutomaticConnection"
        Me.mnuAutomaticConnection.Size = New System.Drawing.Size(93, 19)
        Me.mnuAutomaticConnection.Text = "Auto-connect"
        '
        'mnuNextChan
        '
        Me.mnuNextChan.Enabled = False
        Me.mnuNextChan.Name = "mnuNextChan"
        Me.mnuNextChan.Padding = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.mnuNextChan.Size = New System.Drawing.Size(73, 19)
        Me.mnuNextChan.Text = "Next chan."
        '
        'mnuStart
        '
        Me.mnuStart.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Size = New System.Drawing.Size(47, 19)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(43, 19)
        Me.mnuStop.Text = "Stop"
        '
        'mnuAbort
        '
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Size = New System.Drawing.Size(49, 19)
        Me.mnuAbort.Text = "Abort"
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.mnuCenterFrequency, Me.txtCenterFrequency, Me.mnuDial, Me.txtDialFrequency, Me.txtPactorLevel, Me.lblQuality, Me.txtQuality, Me.mnuBearing, Me.txtBearing, Me.mnuRange, Me.txtRange})
        Me.mnuChannel.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuChannel.Location = New System.Drawing.Point(0, 27)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(884, 27)
        Me.mnuChannel.TabIndex = 3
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
        Me.mnuCenterFrequency.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.mnuCenterFrequency.Name = "mnuCenterFrequency"
        Me.mnuCenterFrequency.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.mnuCenterFrequency.Size = New System.Drawing.Size(120, 19)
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
        Me.mnuDial.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.mnuDial.Name = "mnuDial"
        Me.mnuDial.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.mnuDial.Size = New System.Drawing.Size(104, 19)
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
        'txtPactorLevel
        '
        Me.txtPactorLevel.AutoSize = False
        Me.txtPactorLevel.BackColor = System.Drawing.SystemColors.Window
        Me.txtPactorLevel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPactorLevel.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.txtPactorLevel.Name = "txtPactorLevel"
        Me.txtPactorLevel.ReadOnly = True
        Me.txtPactorLevel.Size = New System.Drawing.Size(50, 23)
        Me.txtPactorLevel.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtPactorLevel.ToolTipText = "Current Pactor level and speed or connection state"
        '
        'lblQuality
        '
        Me.lblQuality.Name = "lblQuality"
        Me.lblQuality.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.lblQuality.Size = New System.Drawing.Size(53, 19)
        Me.lblQuality.Text = "Quality:"
        Me.lblQuality.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtQuality
        '
        Me.txtQuality.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.txtQuality.AutoSize = False
        Me.txtQuality.BackColor = System.Drawing.SystemColors.Window
        Me.txtQuality.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtQuality.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.txtQuality.Name = "txtQuality"
        Me.txtQuality.ReadOnly = True
        Me.txtQuality.Size = New System.Drawing.Size(26, 23)
        Me.txtQuality.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuBearing
        '
        Me.mnuBearing.Name = "mnuBearing"
        Me.mnuBearing.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.mnuBearing.Size = New System.Drawing.Size(55, 19)
        Me.mnuBearing.Text = "Bearing:"
        Me.mnuBearing.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtBearing
        '
        Me.txtBearing.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBearing.Margin = New System.Windows.Forms.Padding(0)
        Me.txtBearing.Name = "txtBearing"
        Me.txtBearing.Size = New System.Drawing.Size(30, 23)
        Me.txtBearing.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuRange
        '
        Me.mnuRange.Name = "mnuRange"
        Me.mnuRange.Size = New System.Drawing.Size(80, 19)
        Me.mnuRange.Text = "Range (km)"
        '
        'txtRange
        '
        Me.txtRange.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRange.Name = "txtRange"
        Me.txtRange.Size = New System.Drawing.Size(40, 23)
        Me.txtRange.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFree, Me.lblBusy, Me.lblProgress, Me.lblTune, Me.lblDirection, Me.lblStatus, Me.lblState, Me.lblTuningError, Me.lblSpace1, Me.lblChannelScan, Me.ToolStripStatusLabel1, Me.lblAutoConnect})
        Me.barStatus.Location = New System.Drawing.Point(0, 81)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(884, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 4
        Me.barStatus.Text = "Status Label"
        '
        'lblFree
        '
        Me.lblFree.Name = "lblFree"
        Me.lblFree.Size = New System.Drawing.Size(0, 17)
        '
        'lblBusy
        '
        Me.lblBusy.ForeColor = System.Drawing.Color.Red
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(0, 17)
        '
        'lblProgress
        '
        Me.lblProgress.Margin = New System.Windows.Forms.Padding(4, 3, 0, 2)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblProgress.Size = New System.Drawing.Size(69, 17)
        Me.lblProgress.Text = "In: 0  Out: 0"
        '
        'lblTune
        '
        Me.lblTune.Name = "lblTune"
        Me.lblTune.Size = New System.Drawing.Size(0, 17)
        '
        'lblDirection
        '
        Me.lblDirection.Name = "lblDirection"
        Me.lblDirection.Size = New System.Drawing.Size(79, 17)
        Me.lblDirection.Text = "Disconnected"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        '
        'lblState
        '
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(0, 17)
        '
        'lblTuningError
        '
        Me.lblTuningError.Name = "lblTuningError"
        Me.lblTuningError.Size = New System.Drawing.Size(0, 17)
        '
        'lblSpace1
        '
        Me.lblSpace1.AutoSize = False
        Me.lblSpace1.Name = "lblSpace1"
        Me.lblSpace1.Size = New System.Drawing.Size(4, 17)
        '
        'lblChannelScan
        '
        Me.lblChannelScan.Name = "lblChannelScan"
        Me.lblChannelScan.Size = New System.Drawing.Size(0, 17)
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(13, 17)
        Me.ToolStripStatusLabel1.Text = "  "
        '
        'lblAutoConnect
        '
        Me.lblAutoConnect.Name = "lblAutoConnect"
        Me.lblAutoConnect.Size = New System.Drawing.Size(186, 17)
        Me.lblAutoConnect.Text = "Time to next Autoconnect = 00:00"
        '
        'txtPactorSession
        '
        Me.txtPactorSession.BackColor = System.Drawing.SystemColors.Window
        Me.txtPactorSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPactorSession.Location = New System.Drawing.Point(0, 113)
        Me.txtPactorSession.Multiline = True
        Me.txtPactorSession.Name = "txtPactorSession"
        Me.txtPactorSession.ReadOnly = True
        Me.txtPactorSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtPactorSession.Size = New System.Drawing.Size(884, 192)
        Me.txtPactorSession.TabIndex = 5
        Me.txtPactorSession.TabStop = False
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        '
        'pbTransfer
        '
        Me.pbTransfer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbTransfer.Location = New System.Drawing.Point(0, 103)
        Me.pbTransfer.Name = "pbTransfer"
        Me.pbTransfer.Size = New System.Drawing.Size(884, 10)
        Me.pbTransfer.TabIndex = 6
        '
        'mnuPactorFavorites
        '
        Me.mnuPactorFavorites.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFavoriteChannels, Me.cmbFavoriteChannels, Me.btnSelectFavorite, Me.btnAddToFavorites, Me.btnRemoveFromFavorites})
        Me.mnuPactorFavorites.Location = New System.Drawing.Point(0, 54)
        Me.mnuPactorFavorites.Name = "mnuPactorFavorites"
        Me.mnuPactorFavorites.Size = New System.Drawing.Size(884, 27)
        Me.mnuPactorFavorites.TabIndex = 5
        Me.mnuPactorFavorites.Text = "Favorites"
        '
        'lblFavoriteChannels
        '
        Me.lblFavoriteChannels.Name = "lblFavoriteChannels"
        Me.lblFavoriteChannels.Size = New System.Drawing.Size(69, 23)
        Me.lblFavoriteChannels.Text = "Favorites:"
        '
        'cmbFavoriteChannels
        '
        Me.cmbFavoriteChannels.DropDownWidth = 300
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
        'tmrAutoConnect
        '
        Me.tmrAutoConnect.Interval = 1000
        '
        'tmrStartAutoConnect
        '
        Me.tmrStartAutoConnect.Interval = 1000
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 10
        '
        'PactorSELSALORSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(884, 305)
        Me.Controls.Add(Me.txtPactorSession)
        Me.Controls.Add(Me.pbTransfer)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuPactorFavorites)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuPactor)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuPactor
        Me.MinimumSize = New System.Drawing.Size(610, 200)
        Me.Name = "PactorSELSALORSession"
        Me.Text = " Pactor Tortatra Session"
        Me.mnuPactor.ResumeLayout(False)
        Me.mnuPactor.PerformLayout()
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.mnuPactorFavorites.ResumeLayout(False)
        Me.mnuPactorFavorites.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuPactor As ActivatingMenuStrip
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChannelSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChannel As System.Windows.Forms.MenuStrip
    Friend WithEvents txtRemoteCallsign As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuCenterFrequency As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtCenterFrequency As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuDial As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtDialFrequency As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents txtPactorLevel As System.Windows.Forms.ToolStripTextBox
End Class

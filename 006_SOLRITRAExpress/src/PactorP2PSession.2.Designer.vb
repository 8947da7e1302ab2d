<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PactorP2PSession
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PactorP2PSession))
        Me.mnuPactor = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTNCSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRadioSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPSKTransmitLevelTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFSKTransmitLevelTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAES = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannel = New System.Windows.Forms.MenuStrip()
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuCenterFrequency = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtCenterFrequency = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuDial = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtDialFrequency = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuBearing = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtBearing = New System.Windows.Forms.ToolStripTextBox()
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblFree = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblBusy = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblProgress = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblTune = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblDirection = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblState = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblTuningError = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtPactorSession = New System.Windows.Forms.TextBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.pbTransfer = New System.Windows.Forms.ProgressBar()
        Me.mnuFavorites = New System.Windows.Forms.MenuStrip()
        Me.lblFavoriteChannels = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbFavoriteChannels = New System.Windows.Forms.ToolStripComboBox()
        Me.btnSelectFavorite = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAddToFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRemoveFromFavorites = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.mnuRange = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtRange = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuPactor.SuspendLayout()
        Me.mnuChannel.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.mnuFavorites.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuPactor
        '
        Me.mnuPactor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuChannelSelection, Me.mnuAES, Me.mnuStart, Me.mnuStop, Me.mnuAbort})
        Me.mnuPactor.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuPactor.Location = New System.Drawing.Point(0, 0)
        Me.mnuPactor.Name = "mnuPactor"
        Me.mnuPactor.Size = New System.Drawing.Size(726, 27)
        Me.mnuPactor.TabIndex = 2
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(38, 19)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTNCSetup, Me.mnuRadioSetup, Me.mnuPSKTransmitLevelTest, Me.mnuFSKTransmitLevelTest})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(61, 19)
        Me.mnuSetup.Text = "Settings"
        '
        'mnuTNCSetup
        '
        Me.mnuTNCSetup.Name = "mnuTNCSetup"
        Me.mnuTNCSetup.Size = New System.Drawing.Size(195, 22)
        Me.mnuTNCSetup.Text = "Pactor TNC Setup..."
        '
        'mnuRadioSetup
        '
        Me.mnuRadioSetup.Name = "mnuRadioSetup"
        Me.mnuRadioSetup.Size = New System.Drawing.Size(195, 22)
        Me.mnuRadioSetup.Text = "Radio Setup..."
        '
        'mnuPSKTransmitLevelTest
        '
        Me.mnuPSKTransmitLevelTest.Name = "mnuPSKTransmitLevelTest"
        Me.mnuPSKTransmitLevelTest.Size = New System.Drawing.Size(195, 22)
        Me.mnuPSKTransmitLevelTest.Text = "PSK Transmit Level Test"
        '
        'mnuFSKTransmitLevelTest
        '
        Me.mnuFSKTransmitLevelTest.Name = "mnuFSKTransmitLevelTest"
        Me.mnuFSKTransmitLevelTest.Size = New System.Drawing.Size(195, 22)
        Me.mnuFSKTransmitLevelTest.Text = "FSK Transmit Level Test"
        '
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Size = New System.Drawing.Size(114, 19)
        Me.mnuChannelSelection.Text = "Channel Selection"
        '
        'mnuAES
        '
        Me.mnuAES.Items.AddRange(New Object() {"AES Off", "AES On"})
        Me.mnuAES.Name = "mnuAES"
        Me.mnuAES.Size = New System.Drawing.Size(75, 23)
        '
        'mnuStart
        '
        Me.mnuStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Size = New System.Drawing.Size(48, 17)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(45, 17)
        Me.mnuStop.Text = "Stop"
        '
        'mnuAbort
        '
        Me.mnuAbort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Size = New System.Drawing.Size(51, 17)
        Me.mnuAbort.Text = "Abort"
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.mnuCenterFrequency, Me.txtCenterFrequency, Me.mnuDial, Me.txtDialFrequency, Me.mnuBearing, Me.txtBearing, Me.mnuRange, Me.txtRange})
        Me.mnuChannel.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuChannel.Location = New System.Drawing.Point(0, 27)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(726, 27)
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
        Me.mnuCenterFrequency.Name = "mnuCenterFrequency"
        Me.mnuCenterFrequency.Size = New System.Drawing.Size(126, 19)
        Me.mnuCenterFrequency.Text = "   Center Freq. (kHz):"
        Me.mnuCenterFrequency.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtCenterFrequency
        '
        Me.txtCenterFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCenterFrequency.Name = "txtCenterFrequency"
        Me.txtCenterFrequency.Size = New System.Drawing.Size(70, 23)
        Me.txtCenterFrequency.Text = "0.000"
        Me.txtCenterFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuDial
        '
        Me.mnuDial.Name = "mnuDial"
        Me.mnuDial.Size = New System.Drawing.Size(111, 19)
        Me.mnuDial.Text = "   Dial Freq. (kHz):"
        Me.mnuDial.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDialFrequency
        '
        Me.txtDialFrequency.BackColor = System.Drawing.SystemColors.Window
        Me.txtDialFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDialFrequency.Name = "txtDialFrequency"
        Me.txtDialFrequency.Size = New System.Drawing.Size(70, 23)
        Me.txtDialFrequency.Text = "0.000"
        Me.txtDialFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuBearing
        '
        Me.mnuBearing.Name = "mnuBearing"
        Me.mnuBearing.Size = New System.Drawing.Size(62, 19)
        Me.mnuBearing.Text = "Bearing:"
        Me.mnuBearing.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtBearing
        '
        Me.txtBearing.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBearing.Name = "txtBearing"
        Me.txtBearing.Size = New System.Drawing.Size(30, 23)
        Me.txtBearing.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFree, Me.lblBusy, Me.lblProgress, Me.lblTune, Me.lblDirection, Me.lblStatus, Me.lblState, Me.lblTuningError})
        Me.barStatus.Location = New System.Drawing.Point(0, 81)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(726, 22)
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
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(67, 17)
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
        'txtPactorSession
        '
        Me.txtPactorSession.BackColor = System.Drawing.SystemColors.Window
        Me.txtPactorSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPactorSession.Location = New System.Drawing.Point(0, 113)
        Me.txtPactorSession.Multiline = True
        Me.txtPactorSession.Name = "txtPactorSession"
        Me.txtPactorSession.ReadOnly = True
        Me.txtPactorSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtPactorSession.Size = New System.Drawing.Size(726, 231)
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
        Me.pbTransfer.Size = New System.Drawing.Size(726, 10)
        Me.pbTransfer.TabIndex = 6
        '
        'mnuFavorites
        '
        Me.mnuFavorites.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFavoriteChannels, Me.cmbFavoriteChannels, Me.btnSelectFavorite, Me.btnAddToFavorites, Me.btnRemoveFromFavorites})
        Me.mnuFavorites.Location = New System.Drawing.Point(0, 54)
        Me.mnuFavorites.Name = "mnuFavorites"
        Me.mnuFavorites.Size = New System.Drawing.Size(726, 27)
        Me.mnuFavorites.TabIndex = 7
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
        Me.cmbFavoriteChannels.Size = New System.Drawing.Size(170, 23)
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
        'tmrStartup
        '
        Me.tmrStartup.Interval = 10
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
        'PactorP2PSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(726, 344)
        Me.Controls.Add(Me.txtPactorSession)
        Me.Controls.Add(Me.pbTransfer)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuFavorites)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuPactor)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuFavorites
        Me.MinimumSize = New System.Drawing.Size(610, 200)
        Me.Name = "PactorP2PSession"
        Me.Text = " Pactor P2P Session"
        Me.mnuPactor.ResumeLayout(False)
        Me.mnuPactor.PerformLayout()
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.mnuFavorites.ResumeLayout(False)
        Me.mnuFavorites.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

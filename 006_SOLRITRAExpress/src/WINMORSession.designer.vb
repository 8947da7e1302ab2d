<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WINMORSession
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
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WINMORSession))
        Me.mnuChannel = New System.Windows.Forms.MenuStrip
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox
        Me.mnuCenterFrequency = New System.Windows.Forms.ToolStripMenuItem
        Me.txtCenterFrequency = New System.Windows.Forms.ToolStripTextBox
        Me.mnuDial = New System.Windows.Forms.ToolStripMenuItem
        Me.txtDialFrequency = New System.Windows.Forms.ToolStripTextBox
        Me.mnuWinmor = New System.Windows.Forms.MenuStrip
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSessionType = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuShowTNC = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem
        Me.barStatus = New System.Windows.Forms.StatusStrip
        Me.lblBusy = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblProgress = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTune = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.txtWINMORSession = New System.Windows.Forms.TextBox
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuAbort = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChannel.SuspendLayout()
        Me.mnuWinmor.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.mnuCenterFrequency, Me.txtCenterFrequency, Me.mnuDial, Me.txtDialFrequency})
        Me.mnuChannel.Location = New System.Drawing.Point(0, 24)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(629, 25)
        Me.mnuChannel.TabIndex = 0
        '
        'txtRemoteCallsign
        '
        Me.txtRemoteCallsign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRemoteCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRemoteCallsign.Name = "txtRemoteCallsign"
        Me.txtRemoteCallsign.Size = New System.Drawing.Size(100, 21)
        Me.txtRemoteCallsign.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuCenterFrequency
        '
        Me.mnuCenterFrequency.Name = "mnuCenterFrequency"
        Me.mnuCenterFrequency.Size = New System.Drawing.Size(147, 21)
        Me.mnuCenterFrequency.Text = "   Center Frequency (kHz):"
        '
        'txtCenterFrequency
        '
        Me.txtCenterFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCenterFrequency.Name = "txtCenterFrequency"
        Me.txtCenterFrequency.Size = New System.Drawing.Size(70, 21)
        Me.txtCenterFrequency.Text = "0.000"
        Me.txtCenterFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuDial
        '
        Me.mnuDial.Name = "mnuDial"
        Me.mnuDial.Size = New System.Drawing.Size(131, 21)
        Me.mnuDial.Text = "   Dial Frequency (kHz):"
        '
        'txtDialFrequency
        '
        Me.txtDialFrequency.BackColor = System.Drawing.SystemColors.Window
        Me.txtDialFrequency.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDialFrequency.Name = "txtDialFrequency"
        Me.txtDialFrequency.ReadOnly = True
        Me.txtDialFrequency.Size = New System.Drawing.Size(70, 21)
        Me.txtDialFrequency.Text = "0.000"
        Me.txtDialFrequency.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'mnuWinmor
        '
        Me.mnuWinmor.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuWinmor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuSessionType, Me.mnuChannelSelection, Me.mnuShowTNC, Me.mnuStart, Me.mnuStop, Me.mnuAbort})
        Me.mnuWinmor.Location = New System.Drawing.Point(0, 0)
        Me.mnuWinmor.Name = "mnuWinmor"
        Me.mnuWinmor.Size = New System.Drawing.Size(629, 24)
        Me.mnuWinmor.TabIndex = 1
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(47, 20)
        Me.mnuSetup.Text = "Setup"
        '
        'mnuSessionType
        '
        Me.mnuSessionType.Name = "mnuSessionType"
        Me.mnuSessionType.Size = New System.Drawing.Size(167, 20)
        Me.mnuSessionType.Text = "Switch to Peer-to-Peer Session"
        '
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Size = New System.Drawing.Size(104, 20)
        Me.mnuChannelSelection.Text = "Channel Selection"
        '
        'mnuShowTNC
        '
        Me.mnuShowTNC.Name = "mnuShowTNC"
        Me.mnuShowTNC.Size = New System.Drawing.Size(93, 20)
        Me.mnuShowTNC.Text = "Show/Hide TNC"
        '
        'mnuStart
        '
        Me.mnuStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Size = New System.Drawing.Size(48, 20)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(45, 20)
        Me.mnuStop.Text = "Stop"
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblBusy, Me.lblProgress, Me.lblTune, Me.lblStatus})
        Me.barStatus.Location = New System.Drawing.Point(0, 49)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(629, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 2
        Me.barStatus.Text = "Status Label"
        '
        'lblBusy
        '
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(71, 17)
        Me.lblBusy.Text = "Channel Free"
        '
        'lblProgress
        '
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(136, 17)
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
        Me.lblStatus.Size = New System.Drawing.Size(71, 17)
        Me.lblStatus.Text = "Disconnected"
        '
        'txtWINMORSession
        '
        Me.txtWINMORSession.BackColor = System.Drawing.Color.White
        Me.txtWINMORSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWINMORSession.Location = New System.Drawing.Point(0, 71)
        Me.txtWINMORSession.Multiline = True
        Me.txtWINMORSession.Name = "txtWINMORSession"
        Me.txtWINMORSession.ReadOnly = True
        Me.txtWINMORSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtWINMORSession.Size = New System.Drawing.Size(629, 249)
        Me.txtWINMORSession.TabIndex = 3
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        '
        'mnuAbort
        '
        Me.mnuAbort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Size = New System.Drawing.Size(51, 20)
        Me.mnuAbort.Text = "Abort"
        '
        'WINMORSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(629, 320)
        Me.Controls.Add(Me.txtWINMORSession)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuWinmor)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuChannel
        Me.MinimumSize = New System.Drawing.Size(600, 200)
        Me.Name = "WINMORSession"
        Me.Text = " WINMOR SELSALOR Session"
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.mnuWinmor.ResumeLayout(False)
        Me.mnuWinmor.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuChannel As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuWinmor As System.Windows.Forms.MenuStrip
    Friend WithEvents txtRemoteCallsign As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents txtCenterFrequency As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents txtDialFrequency As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChannelSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents mnuShowTNC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCenterFrequency As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDial As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtWINMORSession As System.Windows.Forms.TextBox
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents lblBusy As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuSessionType As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblProgress As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTune As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuAbort As System.Windows.Forms.ToolStripMenuItem
End Class

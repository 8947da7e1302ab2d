<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PactorSession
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PactorSession))
        Me.mnuPactor = New System.Windows.Forms.MenuStrip
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAbort = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChannel = New System.Windows.Forms.MenuStrip
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox
        Me.mnuCenterFrequency = New System.Windows.Forms.ToolStripMenuItem
        Me.txtCenterFrequency = New System.Windows.Forms.ToolStripTextBox
        Me.mnuDial = New System.Windows.Forms.ToolStripMenuItem
        Me.txtDialFrequency = New System.Windows.Forms.ToolStripTextBox
        Me.barStatus = New System.Windows.Forms.StatusStrip
        Me.lblFree = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblBusy = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblProgress = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTune = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblDirection = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblState = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTuningError = New System.Windows.Forms.ToolStripStatusLabel
        Me.txtPactorSession = New System.Windows.Forms.TextBox
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuPactor.SuspendLayout()
        Me.mnuChannel.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuPactor
        '
        Me.mnuPactor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuChannelSelection, Me.mnuStart, Me.mnuStop, Me.mnuAbort})
        Me.mnuPactor.Location = New System.Drawing.Point(0, 0)
        Me.mnuPactor.Name = "mnuPactor"
        Me.mnuPactor.Size = New System.Drawing.Size(592, 24)
        Me.mnuPactor.TabIndex = 2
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
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Size = New System.Drawing.Size(104, 20)
        Me.mnuChannelSelection.Text = "Channel Selection"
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
        'mnuAbort
        '
        Me.mnuAbort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Size = New System.Drawing.Size(51, 20)
        Me.mnuAbort.Text = "Abort"
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.mnuCenterFrequency, Me.txtCenterFrequency, Me.mnuDial, Me.txtDialFrequency})
        Me.mnuChannel.Location = New System.Drawing.Point(0, 24)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(592, 25)
        Me.mnuChannel.TabIndex = 3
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
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFree, Me.lblBusy, Me.lblProgress, Me.lblTune, Me.lblDirection, Me.lblStatus, Me.lblState, Me.lblTuningError})
        Me.barStatus.Location = New System.Drawing.Point(0, 49)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(592, 22)
        Me.barStatus.TabIndex = 4
        Me.barStatus.Text = "Status Label"
        '
        'lblFree
        '
        Me.lblFree.Name = "lblFree"
        Me.lblFree.Size = New System.Drawing.Size(71, 17)
        Me.lblFree.Text = "Channel Free"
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
        Me.lblDirection.Size = New System.Drawing.Size(71, 17)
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
        Me.txtPactorSession.BackColor = System.Drawing.Color.White
        Me.txtPactorSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPactorSession.Location = New System.Drawing.Point(0, 71)
        Me.txtPactorSession.Multiline = True
        Me.txtPactorSession.Name = "txtPactorSession"
        Me.txtPactorSession.ReadOnly = True
        Me.txtPactorSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtPactorSession.Size = New System.Drawing.Size(592, 102)
        Me.txtPactorSession.TabIndex = 5
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        Me.tmrPoll.Interval = 50
        '
        'PactorSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(592, 173)
        Me.Controls.Add(Me.txtPactorSession)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuPactor)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(600, 200)
        Me.Name = "PactorSession"
        Me.Text = " Pactor SELSALOR Session"
        Me.mnuPactor.ResumeLayout(False)
        Me.mnuPactor.PerformLayout()
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuPactor As System.Windows.Forms.MenuStrip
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
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblBusy As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtPactorSession As System.Windows.Forms.TextBox
    Friend WithEvents lblState As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents lblDirection As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTuningError As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblFree As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblProgress As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTune As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuAbort As System.Windows.Forms.ToolStripMenuItem
End Class

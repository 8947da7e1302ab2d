<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAutoPoll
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAutoPoll))
        Me.dgvChannels = New System.Windows.Forms.DataGridView()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFrequency = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSessionType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colInterval = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastTry = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastSuccess = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumTries = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AutoPollMenu = New System.Windows.Forms.MenuStrip()
        Me.mnuAddSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetCounts = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoChannelSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEnablePolling = New System.Windows.Forms.ToolStripComboBox()
        CType(Me.dgvChannels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AutoPollMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvChannels
        '
        Me.dgvChannels.AllowUserToAddRows = False
        Me.dgvChannels.AllowUserToDeleteRows = False
        Me.dgvChannels.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvChannels.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCallsign, Me.colFrequency, Me.colSessionType, Me.colInterval, Me.colLastTry, Me.colLastSuccess, Me.colNumTries, Me.colNumConnections})
        Me.dgvChannels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvChannels.Location = New System.Drawing.Point(0, 27)
        Me.dgvChannels.MultiSelect = False
        Me.dgvChannels.Name = "dgvChannels"
        Me.dgvChannels.ReadOnly = True
        Me.dgvChannels.RowHeadersVisible = False
        Me.dgvChannels.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvChannels.Size = New System.Drawing.Size(665, 229)
        Me.dgvChannels.TabIndex = 1
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "Callsign"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 70
        '
        'colFrequency
        '
        Me.colFrequency.HeaderText = "Frequency"
        Me.colFrequency.Name = "colFrequency"
        Me.colFrequency.ReadOnly = True
        Me.colFrequency.Width = 70
        '
        'colSessionType
        '
        Me.colSessionType.HeaderText = "Session type"
        Me.colSessionType.Name = "colSessionType"
        Me.colSessionType.ReadOnly = True
        Me.colSessionType.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colSessionType.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colSessionType.Width = 80
        '
        'colInterval
        '
        Me.colInterval.HeaderText = "Interval"
        Me.colInterval.Name = "colInterval"
        Me.colInterval.ReadOnly = True
        Me.colInterval.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colInterval.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colInterval.Width = 60
        '
        'colLastTry
        '
        Me.colLastTry.HeaderText = "Last try"
        Me.colLastTry.Name = "colLastTry"
        Me.colLastTry.ReadOnly = True
        '
        'colLastSuccess
        '
        Me.colLastSuccess.HeaderText = "Last Success"
        Me.colLastSuccess.Name = "colLastSuccess"
        Me.colLastSuccess.ReadOnly = True
        '
        'colNumTries
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNumTries.DefaultCellStyle = DataGridViewCellStyle1
        Me.colNumTries.HeaderText = "# Tries"
        Me.colNumTries.Name = "colNumTries"
        Me.colNumTries.ReadOnly = True
        Me.colNumTries.Width = 70
        '
        'colNumConnections
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNumConnections.DefaultCellStyle = DataGridViewCellStyle2
        Me.colNumConnections.HeaderText = "# Success"
        Me.colNumConnections.Name = "colNumConnections"
        Me.colNumConnections.ReadOnly = True
        Me.colNumConnections.Width = 85
        '
        'AutoPollMenu
        '
        Me.AutoPollMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddSession, Me.mnuEditSession, Me.mnuRemoveSession, Me.mnuResetCounts, Me.mnuAutoChannelSettings, Me.mnuEnablePolling})
        Me.AutoPollMenu.Location = New System.Drawing.Point(0, 0)
        Me.AutoPollMenu.Name = "AutoPollMenu"
        Me.AutoPollMenu.Size = New System.Drawing.Size(665, 27)
        Me.AutoPollMenu.TabIndex = 2
        Me.AutoPollMenu.Text = "MenuStrip1"
        '
        'mnuAddSession
        '
        Me.mnuAddSession.Name = "mnuAddSession"
        Me.mnuAddSession.Size = New System.Drawing.Size(84, 23)
        Me.mnuAddSession.Text = "Add-session"
        '
        'mnuEditSession
        '
        Me.mnuEditSession.Name = "mnuEditSession"
        Me.mnuEditSession.Size = New System.Drawing.Size(82, 23)
        Me.mnuEditSession.Text = "Edit-session"
        '
        'mnuRemoveSession
        '
        Me.mnuRemoveSession.Name = "mnuRemoveSession"
        Me.mnuRemoveSession.Size = New System.Drawing.Size(106, 23)
        Me.mnuRemoveSession.Text = "Remove-Session"
        '
        'mnuResetCounts
        '
        Me.mnuResetCounts.Name = "mnuResetCounts"
        Me.mnuResetCounts.Size = New System.Drawing.Size(90, 23)
        Me.mnuResetCounts.Text = "Reset-Counts"
        '
        'mnuAutoChannelSettings
        '
        Me.mnuAutoChannelSettings.Name = "mnuAutoChannelSettings"
        Me.mnuAutoChannelSettings.Size = New System.Drawing.Size(92, 23)
        Me.mnuAutoChannelSettings.Text = "Auto-channel"
        '
        'mnuEnablePolling
        '
        Me.mnuEnablePolling.AutoCompleteCustomSource.AddRange(New String() {"Enable polling", "Disable polling"})
        Me.mnuEnablePolling.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.mnuEnablePolling.Items.AddRange(New Object() {"Disable polling", "Enable polling", "Enable if no Internet"})
        Me.mnuEnablePolling.MaxDropDownItems = 2
        Me.mnuEnablePolling.Name = "mnuEnablePolling"
        Me.mnuEnablePolling.Size = New System.Drawing.Size(130, 23)
        '
        'DialogAutoPoll
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(665, 256)
        Me.Controls.Add(Me.dgvChannels)
        Me.Controls.Add(Me.AutoPollMenu)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.AutoPollMenu
        Me.MaximizeBox = False
        Me.Name = "DialogAutoPoll"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Automatic Polling Control"
        CType(Me.dgvChannels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AutoPollMenu.ResumeLayout(False)
        Me.AutoPollMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgvChannels As DataGridView
    Friend WithEvents AutoPollMenu As MenuStrip
    Friend WithEvents mnuAddSession As ToolStripMenuItem
    Friend WithEvents mnuEditSession As ToolStripMenuItem
    Friend WithEvents mnuRemoveSession As ToolStripMenuItem
    Friend WithEvents mnuEnablePolling As ToolStripComboBox
    Friend WithEvents mnuAutoChannelSettings As ToolStripMenuItem
    Friend WithEvents mnuResetCounts As ToolStripMenuItem
    Friend WithEvents colCallsign As DataGridViewTextBoxColumn
    Friend WithEvents colFrequency As DataGridViewTextBoxColumn
    Friend WithEvents colSessionType As DataGridViewTextBoxColumn
    Friend WithEvents colInterval As DataGridViewTextBoxColumn
    Friend WithEvents colLastTry As DataGridViewTextBoxColumn
    Friend WithEvents colLastSuccess As DataGridViewTextBoxColumn
    Friend WithEvents colNumTries As DataGridViewTextBoxColumn
    Friend WithEvents colNumConnections As DataGridViewTextBoxColumn
End Class

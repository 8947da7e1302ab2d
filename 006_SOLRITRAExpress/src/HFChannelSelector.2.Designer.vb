<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HFChannelSelector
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HFChannelSelector))
        Me.mnuChannelSelector = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdateViaRadio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForecast = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSFI = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSOLRITRAType = New System.Windows.Forms.ToolStripComboBox()
        Me.lblAdvice = New System.Windows.Forms.Label()
        Me.grdChannels = New System.Windows.Forms.DataGridView()
        Me.Callsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Frequency = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Mode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GridSquare = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Hours = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Group = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Range = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Bearing = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Reliability = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Quality = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.mnuChannelSelector.SuspendLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuChannelSelector
        '
        Me.mnuChannelSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelect, Me.mnuUpdate, Me.mnuUpdateViaRadio, Me.mnuMap, Me.mnuForecast, Me.mnuSFI, Me.mnuExit, Me.mnuSOLRITRAType})
        Me.mnuChannelSelector.Location = New System.Drawing.Point(0, 0)
        Me.mnuChannelSelector.Name = "mnuChannelSelector"
        Me.mnuChannelSelector.Size = New System.Drawing.Size(712, 27)
        Me.mnuChannelSelector.TabIndex = 0
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(38, 23)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSelect
        '
        Me.mnuSelect.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuSelect.Name = "mnuSelect"
        Me.mnuSelect.Size = New System.Drawing.Size(101, 23)
        Me.mnuSelect.Text = "Select Channel"
        '
        'mnuUpdate
        '
        Me.mnuUpdate.Name = "mnuUpdate"
        Me.mnuUpdate.Size = New System.Drawing.Size(120, 23)
        Me.mnuUpdate.Text = "Update Via Internet"
        '
        'mnuUpdateViaRadio
        '
        Me.mnuUpdateViaRadio.Name = "mnuUpdateViaRadio"
        Me.mnuUpdateViaRadio.Size = New System.Drawing.Size(109, 23)
        Me.mnuUpdateViaRadio.Text = "Update Via Radio"
        '
        'mnuMap
        '
        Me.mnuMap.Name = "mnuMap"
        Me.mnuMap.Size = New System.Drawing.Size(43, 23)
        Me.mnuMap.Text = "Map"
        '
        'mnuForecast
        '
        Me.mnuForecast.Name = "mnuForecast"
        Me.mnuForecast.Size = New System.Drawing.Size(63, 23)
        Me.mnuForecast.Text = "Forecast"
        '
        'mnuSFI
        '
        Me.mnuSFI.Name = "mnuSFI"
        Me.mnuSFI.Size = New System.Drawing.Size(34, 23)
        Me.mnuSFI.Text = "SFI"
        '
        'mnuSOLRITRAType
        '
        Me.mnuSOLRITRAType.Items.AddRange(New Object() {"All SOLRITRA", "Radio-only capable SOLRITRA"})
        Me.mnuSOLRITRAType.Name = "mnuSOLRITRAType"
        Me.mnuSOLRITRAType.Size = New System.Drawing.Size(155, 23)
        '
        'lblAdvice
        '
        Me.lblAdvice.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblAdvice.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblAdvice.Location = New System.Drawing.Point(0, 27)
        Me.lblAdvice.Name = "lblAdvice"
        Me.lblAdvice.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblAdvice.Size = New System.Drawing.Size(712, 22)
        Me.lblAdvice.TabIndex = 1
        Me.lblAdvice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grdChannels
        '
        Me.grdChannels.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdChannels.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdChannels.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdChannels.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Callsign, Me.Frequency, Me.Mode, Me.GridSquare, Me.Hours, Me.Group, Me.Range, Me.Bearing, Me.Reliability, Me.Quality})
        Me.grdChannels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdChannels.EnableHeadersVisualStyles = False
        Me.grdChannels.Location = New System.Drawing.Point(0, 49)
        Me.grdChannels.MultiSelect = False
        Me.grdChannels.Name = "grdChannels"
        Me.grdChannels.ReadOnly = True
        Me.grdChannels.RowHeadersVisible = False
        Me.grdChannels.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdChannels.Size = New System.Drawing.Size(712, 420)
        Me.grdChannels.TabIndex = 0
        '
        'Callsign
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Callsign.DefaultCellStyle = DataGridViewCellStyle2
        Me.Callsign.HeaderText = "Callsign"
        Me.Callsign.Name = "Callsign"
        Me.Callsign.ReadOnly = True
        Me.Callsign.Width = 75
        '
        'Frequency
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.Frequency.DefaultCellStyle = DataGridViewCellStyle3
        Me.Frequency.HeaderText = "Frequency (kHz)"
        Me.Frequency.Name = "Frequency"
        Me.Frequency.ReadOnly = True
        Me.Frequency.Width = 70
        '
        'Mode
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Mode.DefaultCellStyle = DataGridViewCellStyle4
        Me.Mode.HeaderText = "Mode"
        Me.Mode.Name = "Mode"
        Me.Mode.ReadOnly = True
        Me.Mode.Width = 93
        '
        'GridSquare
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.GridSquare.DefaultCellStyle = DataGridViewCellStyle5
        Me.GridSquare.HeaderText = "Grid Square"
        Me.GridSquare.Name = "GridSquare"
        Me.GridSquare.ReadOnly = True
        Me.GridSquare.Width = 77
        '
        'Hours
        '
        Me.Hours.HeaderText = "Hours"
        Me.Hours.Name = "Hours"
        Me.Hours.ReadOnly = True
        Me.Hours.Width = 45
        '
        'Group
        '
        Me.Group.HeaderText = "Group"
        Me.Group.Name = "Group"
        Me.Group.ReadOnly = True
        Me.Group.Width = 75
        '
        'Range
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.Range.DefaultCellStyle = DataGridViewCellStyle6
        Me.Range.HeaderText = "Distance (km)"
        Me.Range.Name = "Range"
        Me.Range.ReadOnly = True
        Me.Range.Width = 65
        '
        'Bearing
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Bearing.DefaultCellStyle = DataGridViewCellStyle7
        Me.Bearing.HeaderText = "Bearing (Degrees)"
        Me.Bearing.Name = "Bearing"
        Me.Bearing.ReadOnly = True
        Me.Bearing.Width = 66
        '
        'Reliability
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Reliability.DefaultCellStyle = DataGridViewCellStyle9
        Me.Reliability.HeaderText = "Path Reliability Estimate"
        Me.Reliability.Name = "Reliability"
        Me.Reliability.ReadOnly = True
        Me.Reliability.Width = 63
        '
        'Quality
        '
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Quality.DefaultCellStyle = DataGridViewCellStyle11
        Me.Quality.HeaderText = "Path Quality Estimate"
        Me.Quality.Name = "Quality"
        Me.Quality.ReadOnly = True
        Me.Quality.Width = 63
        '
        'tmrStart
        '
        '
        'HFChannelSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(712, 469)
        Me.Controls.Add(Me.grdChannels)
        Me.Controls.Add(Me.lblAdvice)
        Me.Controls.Add(Me.mnuChannelSelector)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuChannelSelector
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(728, 450)
        Me.Name = "HFChannelSelector"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " HF Channel Selector"
        Me.mnuChannelSelector.ResumeLayout(False)
        Me.mnuChannelSelector.PerformLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

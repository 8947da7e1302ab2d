<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChannelsSelector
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChannelsSelector))
        Me.mnuChannelSelector = New System.Windows.Forms.MenuStrip
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChannelsFilter = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem
        Me.lblDescription = New System.Windows.Forms.Label
        Me.grdChannels = New System.Windows.Forms.DataGridView
        Me.Callsign = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Frequency = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Mode = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.GridSquare = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Range = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Bearing = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Quality = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.mnuChannelSelector.SuspendLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuChannelSelector
        '
        Me.mnuChannelSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuChannelsFilter, Me.mnuSelect})
        Me.mnuChannelSelector.Location = New System.Drawing.Point(0, 0)
        Me.mnuChannelSelector.Name = "mnuChannelSelector"
        Me.mnuChannelSelector.Size = New System.Drawing.Size(499, 24)
        Me.mnuChannelSelector.TabIndex = 0
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(40, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuChannelsFilter
        '
        Me.mnuChannelsFilter.Name = "mnuChannelsFilter"
        Me.mnuChannelsFilter.Size = New System.Drawing.Size(105, 20)
        Me.mnuChannelsFilter.Text = "Channels Filter"
        '
        'mnuSelect
        '
        Me.mnuSelect.Name = "mnuSelect"
        Me.mnuSelect.Size = New System.Drawing.Size(122, 20)
        Me.mnuSelect.Text = "Channel Selection"
        '
        'lblDescription
        '
        Me.lblDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDescription.Location = New System.Drawing.Point(0, 24)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblDescription.Size = New System.Drawing.Size(499, 22)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "Description Label . . ."
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grdChannels
        '
        Me.grdChannels.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdChannels.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdChannels.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdChannels.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Callsign, Me.Frequency, Me.Mode, Me.GridSquare, Me.Range, Me.Bearing, Me.Quality})
        Me.grdChannels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdChannels.Location = New System.Drawing.Point(0, 46)
        Me.grdChannels.MultiSelect = False
        Me.grdChannels.Name = "grdChannels"
        Me.grdChannels.ReadOnly = True
        Me.grdChannels.RowHeadersVisible = False
        Me.grdChannels.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdChannels.Size = New System.Drawing.Size(499, 486)
        Me.grdChannels.TabIndex = 3
        '
        'Callsign
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Callsign.DefaultCellStyle = DataGridViewCellStyle2
        Me.Callsign.HeaderText = "Callsign"
        Me.Callsign.Name = "Callsign"
        Me.Callsign.ReadOnly = True
        Me.Callsign.Width = 80
        '
        'Frequency
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.Frequency.DefaultCellStyle = DataGridViewCellStyle3
        Me.Frequency.HeaderText = "Frequency (kHz)"
        Me.Frequency.Name = "Frequency"
        Me.Frequency.ReadOnly = True
        Me.Frequency.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Frequency.Width = 70
        '
        'Mode
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Mode.DefaultCellStyle = DataGridViewCellStyle4
        Me.Mode.HeaderText = "Mode"
        Me.Mode.Name = "Mode"
        Me.Mode.ReadOnly = True
        Me.Mode.Width = 70
        '
        'GridSquare
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.GridSquare.DefaultCellStyle = DataGridViewCellStyle5
        Me.GridSquare.HeaderText = "Grid Square"
        Me.GridSquare.Name = "GridSquare"
        Me.GridSquare.ReadOnly = True
        Me.GridSquare.Width = 70
        '
        'Range
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.Range.DefaultCellStyle = DataGridViewCellStyle6
        Me.Range.HeaderText = "Distance (Kilometers)"
        Me.Range.Name = "Range"
        Me.Range.ReadOnly = True
        Me.Range.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Range.Width = 70
        '
        'Bearing
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Bearing.DefaultCellStyle = DataGridViewCellStyle7
        Me.Bearing.HeaderText = "Bearing (Degrees)"
        Me.Bearing.Name = "Bearing"
        Me.Bearing.ReadOnly = True
        Me.Bearing.Width = 60
        '
        'Quality
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Quality.DefaultCellStyle = DataGridViewCellStyle8
        Me.Quality.HeaderText = "Path Quality Estimate"
        Me.Quality.Name = "Quality"
        Me.Quality.ReadOnly = True
        Me.Quality.Width = 60
        '
        'ChannelsSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(499, 532)
        Me.Controls.Add(Me.grdChannels)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.mnuChannelSelector)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuChannelSelector
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChannelsSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Channel Selector"
        Me.mnuChannelSelector.ResumeLayout(False)
        Me.mnuChannelSelector.PerformLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuChannelSelector As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChannelsFilter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents grdChannels As System.Windows.Forms.DataGridView
    Friend WithEvents Callsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Frequency As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Mode As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GridSquare As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Range As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Bearing As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Quality As System.Windows.Forms.DataGridViewTextBoxColumn
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PacketP2PChannelSelector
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
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PacketP2PChannelSelector))
        Me.grdChannels = New System.Windows.Forms.DataGridView()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.mnuChannelSelector = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.Callsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RelayOne = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RelayTwo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Mode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Frequency = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuChannelSelector.SuspendLayout()
        Me.SuspendLayout()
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
        Me.grdChannels.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Callsign, Me.RelayOne, Me.RelayTwo, Me.Mode, Me.Frequency})
        Me.grdChannels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdChannels.Location = New System.Drawing.Point(0, 46)
        Me.grdChannels.MultiSelect = False
        Me.grdChannels.Name = "grdChannels"
        Me.grdChannels.ReadOnly = True
        Me.grdChannels.RowHeadersVisible = False
        Me.grdChannels.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdChannels.Size = New System.Drawing.Size(441, 402)
        Me.grdChannels.TabIndex = 0
        '
        'lblDescription
        '
        Me.lblDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDescription.Location = New System.Drawing.Point(0, 24)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblDescription.Size = New System.Drawing.Size(441, 22)
        Me.lblDescription.TabIndex = 6
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'mnuChannelSelector
        '
        Me.mnuChannelSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSelect, Me.mnuAddStation, Me.mnuRemove, Me.mnuEditStation})
        Me.mnuChannelSelector.Location = New System.Drawing.Point(0, 0)
        Me.mnuChannelSelector.Name = "mnuChannelSelector"
        Me.mnuChannelSelector.Size = New System.Drawing.Size(441, 24)
        Me.mnuChannelSelector.TabIndex = 5
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(38, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSelect
        '
        Me.mnuSelect.Name = "mnuSelect"
        Me.mnuSelect.Size = New System.Drawing.Size(90, 20)
        Me.mnuSelect.Text = "Select Station"
        '
        'mnuAddStation
        '
        Me.mnuAddStation.Name = "mnuAddStation"
        Me.mnuAddStation.Size = New System.Drawing.Size(81, 20)
        Me.mnuAddStation.Text = "Add Station"
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(102, 20)
        Me.mnuRemove.Text = "Remove Station"
        '
        'mnuEditStation
        '
        Me.mnuEditStation.Name = "mnuEditStation"
        Me.mnuEditStation.Size = New System.Drawing.Size(79, 20)
        Me.mnuEditStation.Text = "Edit Station"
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
        'RelayOne
        '
        Me.RelayOne.HeaderText = "Digi 1"
        Me.RelayOne.Name = "RelayOne"
        Me.RelayOne.ReadOnly = True
        '
        'RelayTwo
        '
        Me.RelayTwo.HeaderText = "Digi 2"
        Me.RelayTwo.Name = "RelayTwo"
        Me.RelayTwo.ReadOnly = True
        '
        'Mode
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Mode.DefaultCellStyle = DataGridViewCellStyle3
        Me.Mode.HeaderText = "Mode"
        Me.Mode.Name = "Mode"
        Me.Mode.ReadOnly = True
        Me.Mode.Width = 70
        '
        'Frequency
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Frequency.DefaultCellStyle = DataGridViewCellStyle4
        Me.Frequency.HeaderText = "Frequency (MHz)"
        Me.Frequency.Name = "Frequency"
        Me.Frequency.ReadOnly = True
        Me.Frequency.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Frequency.Width = 70
        '
        'PacketP2PChannelSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(441, 448)
        Me.Controls.Add(Me.grdChannels)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.mnuChannelSelector)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PacketP2PChannelSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Packet P2P Favorite Stations"
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuChannelSelector.ResumeLayout(False)
        Me.mnuChannelSelector.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents grdChannels As DataGridView
    Friend WithEvents lblDescription As Label
    Friend WithEvents mnuChannelSelector As MenuStrip
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents mnuSelect As ToolStripMenuItem
    Friend WithEvents mnuRemove As ToolStripMenuItem
    Friend WithEvents mnuAddStation As ToolStripMenuItem
    Friend WithEvents mnuEditStation As ToolStripMenuItem
    Friend WithEvents Callsign As DataGridViewTextBoxColumn
    Friend WithEvents RelayOne As DataGridViewTextBoxColumn
    Friend WithEvents RelayTwo As DataGridViewTextBoxColumn
    Friend WithEvents Mode As DataGridViewTextBoxColumn
    Friend WithEvents Frequency As DataGridViewTextBoxColumn
End Class

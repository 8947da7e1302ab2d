<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RPRP2PChannelSelector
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
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RPRP2PChannelSelector))
        Me.mnuChannelSelector = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.grdChannels = New System.Windows.Forms.DataGridView()
        Me.Callsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RelayOne = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Frequency = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuChannelSelector.SuspendLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuChannelSelector
        '
        Me.mnuChannelSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSelect, Me.mnuRemove})
        Me.mnuChannelSelector.Location = New System.Drawing.Point(0, 0)
        Me.mnuChannelSelector.Name = "mnuChannelSelector"
        Me.mnuChannelSelector.Size = New System.Drawing.Size(304, 24)
        Me.mnuChannelSelector.TabIndex = 6
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSelect
        '
        Me.mnuSelect.Name = "mnuSelect"
        Me.mnuSelect.Size = New System.Drawing.Size(90, 20)
        Me.mnuSelect.Text = "Select Station"
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(132, 20)
        Me.mnuRemove.Text = "Remove Station Entry"
        '
        'lblDescription
        '
        Me.lblDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDescription.Location = New System.Drawing.Point(0, 24)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblDescription.Size = New System.Drawing.Size(304, 22)
        Me.lblDescription.TabIndex = 7
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grdChannels
        '
        Me.grdChannels.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdChannels.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdChannels.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdChannels.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Callsign, Me.RelayOne, Me.Frequency})
        Me.grdChannels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdChannels.Location = New System.Drawing.Point(0, 46)
        Me.grdChannels.MultiSelect = False
        Me.grdChannels.Name = "grdChannels"
        Me.grdChannels.ReadOnly = True
        Me.grdChannels.RowHeadersVisible = False
        Me.grdChannels.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdChannels.Size = New System.Drawing.Size(304, 351)
        Me.grdChannels.TabIndex = 0
        '
        'Callsign
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Callsign.DefaultCellStyle = DataGridViewCellStyle9
        Me.Callsign.HeaderText = "Callsign"
        Me.Callsign.Name = "Callsign"
        Me.Callsign.ReadOnly = True
        Me.Callsign.Width = 80
        '
        'RelayOne
        '
        Me.RelayOne.HeaderText = "Relay"
        Me.RelayOne.Name = "RelayOne"
        Me.RelayOne.ReadOnly = True
        '
        'Frequency
        '
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Frequency.DefaultCellStyle = DataGridViewCellStyle14
        Me.Frequency.HeaderText = "Frequency (kHz)"
        Me.Frequency.Name = "Frequency"
        Me.Frequency.ReadOnly = True
        Me.Frequency.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'RPRP2PChannelSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(304, 397)
        Me.Controls.Add(Me.grdChannels)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.mnuChannelSelector)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "RPRP2PChannelSelector"
        Me.Text = "RPR P2P Channel Selector"
        Me.mnuChannelSelector.ResumeLayout(False)
        Me.mnuChannelSelector.PerformLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuChannelSelector As MenuStrip
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents mnuSelect As ToolStripMenuItem
    Friend WithEvents mnuRemove As ToolStripMenuItem
    Friend WithEvents lblDescription As Label
    Friend WithEvents grdChannels As DataGridView
    Friend WithEvents Callsign As DataGridViewTextBoxColumn
    Friend WithEvents RelayOne As DataGridViewTextBoxColumn
    Friend WithEvents Frequency As DataGridViewTextBoxColumn
End Class

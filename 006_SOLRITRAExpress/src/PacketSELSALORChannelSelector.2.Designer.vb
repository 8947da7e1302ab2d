<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PacketSELSALORChannelSelector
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PacketSELSALORChannelSelector))
        Me.mnuChannelSelector = New System.Windows.Forms.MenuStrip()
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdateTable = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdateTableViaRadio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.grdChannels = New System.Windows.Forms.DataGridView()
        Me.Callsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Frequency = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Baud = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GridSquare = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Group = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Range = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Bearing = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuChannelSelector.SuspendLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuChannelSelector
        '
        Me.mnuChannelSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelect, Me.mnuUpdateTable, Me.mnuUpdateTableViaRadio, Me.mnuExit})
        Me.mnuChannelSelector.Location = New System.Drawing.Point(0, 0)
        Me.mnuChannelSelector.Name = "mnuChannelSelector"
        Me.mnuChannelSelector.Padding = New System.Windows.Forms.Padding(7, 2, 0, 2)
        Me.mnuChannelSelector.Size = New System.Drawing.Size(563, 24)
        Me.mnuChannelSelector.TabIndex = 1
        '
        'mnuSelect
        '
        Me.mnuSelect.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuSelect.Name = "mnuSelect"
        Me.mnuSelect.Size = New System.Drawing.Size(101, 20)
        Me.mnuSelect.Text = "Select Channel"
        '
        'mnuUpdateTable
        '
        Me.mnuUpdateTable.Name = "mnuUpdateTable"
        Me.mnuUpdateTable.Size = New System.Drawing.Size(150, 20)
        Me.mnuUpdateTable.Text = "Update Table Via Internet"
        '
        'mnuUpdateTableViaRadio
        '
        Me.mnuUpdateTableViaRadio.Name = "mnuUpdateTableViaRadio"
        Me.mnuUpdateTableViaRadio.Size = New System.Drawing.Size(139, 20)
        Me.mnuUpdateTableViaRadio.Text = "Update Table Via Radio"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(38, 20)
        Me.mnuExit.Text = "Exit"
        '
        'lblDescription
        '
        Me.lblDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDescription.Location = New System.Drawing.Point(0, 24)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Padding = New System.Windows.Forms.Padding(7, 0, 0, 0)
        Me.lblDescription.Size = New System.Drawing.Size(563, 25)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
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
        Me.grdChannels.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Callsign, Me.Frequency, Me.Baud, Me.GridSquare, Me.Group, Me.Range, Me.Bearing})
        Me.grdChannels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdChannels.Location = New System.Drawing.Point(0, 49)
        Me.grdChannels.MultiSelect = False
        Me.grdChannels.Name = "grdChannels"
        Me.grdChannels.ReadOnly = True
        Me.grdChannels.RowHeadersVisible = False
        Me.grdChannels.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdChannels.Size = New System.Drawing.Size(563, 424)
        Me.grdChannels.TabIndex = 0
        '
        'Callsign
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Callsign.DefaultCellStyle = DataGridViewCellStyle2
        Me.Callsign.HeaderText = "Callsign"
        Me.Callsign.Name = "Callsign"
        Me.Callsign.ReadOnly = True
        Me.Callsign.Width = 88
        '
        'Frequency
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Frequency.DefaultCellStyle = DataGridViewCellStyle3
        Me.Frequency.HeaderText = "Frequency (MHz)"
        Me.Frequency.Name = "Frequency"
        Me.Frequency.ReadOnly = True
        Me.Frequency.Width = 77
        '
        'Baud
        '
        Me.Baud.HeaderText = "Baud"
        Me.Baud.Name = "Baud"
        Me.Baud.ReadOnly = True
        Me.Baud.Width = 77
        '
        'GridSquare
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.GridSquare.DefaultCellStyle = DataGridViewCellStyle4
        Me.GridSquare.HeaderText = "Grid Square"
        Me.GridSquare.Name = "GridSquare"
        Me.GridSquare.ReadOnly = True
        Me.GridSquare.Width = 77
        '
        'Group
        '
        Me.Group.HeaderText = "Group"
        Me.Group.Name = "Group"
        Me.Group.ReadOnly = True
        Me.Group.Width = 66
        '
        'Range
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Range.DefaultCellStyle = DataGridViewCellStyle5
        Me.Range.HeaderText = "Distance (Kilometers)"
        Me.Range.Name = "Range"
        Me.Range.ReadOnly = True
        Me.Range.Width = 77
        '
        'Bearing
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Bearing.DefaultCellStyle = DataGridViewCellStyle6
        Me.Bearing.HeaderText = "Bearing (Degrees)"
        Me.Bearing.Name = "Bearing"
        Me.Bearing.ReadOnly = True
        Me.Bearing.Width = 66
        '
        'PacketSELSALORChannelSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(563, 473)
        Me.Controls.Add(Me.grdChannels)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.mnuChannelSelector)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PacketSELSALORChannelSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Packet Channel Selector"
        Me.mnuChannelSelector.ResumeLayout(False)
        Me.mnuChannelSelector.PerformLayout()
        CType(Me.grdChannels, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

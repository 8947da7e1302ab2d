<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class P2PChannelSelector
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(P2PChannelSelector))
        Me.mnuPeerSelector = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.grdPeerStations = New System.Windows.Forms.DataGridView()
        Me.Callsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Frequency = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuPeerSelector.SuspendLayout()
        CType(Me.grdPeerStations, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuPeerSelector
        '
        Me.mnuPeerSelector.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSelect, Me.mnuRemove})
        Me.mnuPeerSelector.Location = New System.Drawing.Point(0, 0)
        Me.mnuPeerSelector.Name = "mnuPeerSelector"
        Me.mnuPeerSelector.Size = New System.Drawing.Size(274, 24)
        Me.mnuPeerSelector.TabIndex = 0
        Me.mnuPeerSelector.Text = "MenuStrip1"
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
        Me.mnuSelect.Size = New System.Drawing.Size(50, 20)
        Me.mnuSelect.Text = "Select"
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(62, 20)
        Me.mnuRemove.Text = "Remove"
        '
        'grdPeerStations
        '
        Me.grdPeerStations.AllowUserToAddRows = False
        Me.grdPeerStations.AllowUserToDeleteRows = False
        Me.grdPeerStations.AllowUserToResizeColumns = False
        Me.grdPeerStations.AllowUserToResizeRows = False
        Me.grdPeerStations.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdPeerStations.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdPeerStations.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdPeerStations.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Callsign, Me.Frequency})
        Me.grdPeerStations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdPeerStations.Location = New System.Drawing.Point(0, 24)
        Me.grdPeerStations.Name = "grdPeerStations"
        Me.grdPeerStations.ReadOnly = True
        Me.grdPeerStations.RowHeadersVisible = False
        Me.grdPeerStations.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdPeerStations.Size = New System.Drawing.Size(274, 286)
        Me.grdPeerStations.TabIndex = 0
        '
        'Callsign
        '
        DataGridViewCellStyle2.Format = "0.000###"
        Me.Callsign.DefaultCellStyle = DataGridViewCellStyle2
        Me.Callsign.HeaderText = "Callsign"
        Me.Callsign.Name = "Callsign"
        Me.Callsign.ReadOnly = True
        Me.Callsign.Width = 110
        '
        'Frequency
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.Format = "0.000###"
        DataGridViewCellStyle3.NullValue = Nothing
        Me.Frequency.DefaultCellStyle = DataGridViewCellStyle3
        Me.Frequency.HeaderText = "Frequency (kHz)"
        Me.Frequency.Name = "Frequency"
        Me.Frequency.ReadOnly = True
        Me.Frequency.Width = 132
        '
        'P2PChannelSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(274, 310)
        Me.Controls.Add(Me.grdPeerStations)
        Me.Controls.Add(Me.mnuPeerSelector)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuPeerSelector
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "P2PChannelSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Peer Station Selector"
        Me.mnuPeerSelector.ResumeLayout(False)
        Me.mnuPeerSelector.PerformLayout()
        CType(Me.grdPeerStations, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuPeerSelector As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents grdPeerStations As System.Windows.Forms.DataGridView
    Friend WithEvents mnuRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Callsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Frequency As System.Windows.Forms.DataGridViewTextBoxColumn
End Class

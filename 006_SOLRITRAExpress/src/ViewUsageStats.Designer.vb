<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewUsageStats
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
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewUsageStats))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.grdStats = New System.Windows.Forms.DataGridView()
        Me.colMonth = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCMSConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRadioConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colP2PConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMESHConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIncomingCMS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIncomingRadio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIncomingP2P = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIncomingMESH = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgoingCMS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgoingRadio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgingP2P = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgoingMESH = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.grdStats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExport})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(915, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuExport
        '
        Me.mnuExport.Name = "mnuExport"
        Me.mnuExport.Size = New System.Drawing.Size(110, 20)
        Me.mnuExport.Text = "Export to CSV file"
        '
        'grdStats
        '
        Me.grdStats.AllowUserToAddRows = False
        Me.grdStats.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdStats.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdStats.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdStats.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colMonth, Me.colCMSConnections, Me.colRadioConnections, Me.colP2PConnections, Me.colMESHConnections, Me.colIncomingCMS, Me.colIncomingRadio, Me.colIncomingP2P, Me.colIncomingMESH, Me.colOutgoingCMS, Me.colOutgoingRadio, Me.colOutgingP2P, Me.colOutgoingMESH})
        Me.grdStats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdStats.Location = New System.Drawing.Point(0, 24)
        Me.grdStats.MultiSelect = False
        Me.grdStats.Name = "grdStats"
        Me.grdStats.ReadOnly = True
        Me.grdStats.RowHeadersVisible = False
        Me.grdStats.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdStats.ShowEditingIcon = False
        Me.grdStats.Size = New System.Drawing.Size(915, 304)
        Me.grdStats.TabIndex = 1
        '
        'colMonth
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colMonth.DefaultCellStyle = DataGridViewCellStyle2
        Me.colMonth.HeaderText = "Month"
        Me.colMonth.Name = "colMonth"
        Me.colMonth.ReadOnly = True
        Me.colMonth.Width = 70
        '
        'colCMSConnections
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colCMSConnections.DefaultCellStyle = DataGridViewCellStyle3
        Me.colCMSConnections.HeaderText = "Tortatra Connections"
        Me.colCMSConnections.Name = "colCMSConnections"
        Me.colCMSConnections.ReadOnly = True
        Me.colCMSConnections.Width = 70
        '
        'colRadioConnections
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colRadioConnections.DefaultCellStyle = DataGridViewCellStyle4
        Me.colRadioConnections.HeaderText = "Radio-only Connections"
        Me.colRadioConnections.Name = "colRadioConnections"
        Me.colRadioConnections.ReadOnly = True
        Me.colRadioConnections.Width = 70
        '
        'colP2PConnections
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colP2PConnections.DefaultCellStyle = DataGridViewCellStyle5
        Me.colP2PConnections.HeaderText = "P2P Connections"
        Me.colP2PConnections.Name = "colP2PConnections"
        Me.colP2PConnections.ReadOnly = True
        Me.colP2PConnections.Width = 70
        '
        'colMESHConnections
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colMESHConnections.DefaultCellStyle = DataGridViewCellStyle6
        Me.colMESHConnections.HeaderText = "MESH Connections"
        Me.colMESHConnections.Name = "colMESHConnections"
        Me.colMESHConnections.ReadOnly = True
        Me.colMESHConnections.Width = 70
        '
        'colIncomingCMS
        '
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colIncomingCMS.DefaultCellStyle = DataGridViewCellStyle13
        Me.colIncomingCMS.HeaderText = "Received Tortatra"
        Me.colIncomingCMS.Name = "colIncomingCMS"
        Me.colIncomingCMS.ReadOnly = True
        Me.colIncomingCMS.Width = 70
        '
        'colIncomingRadio
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colIncomingRadio.DefaultCellStyle = DataGridViewCellStyle7
        Me.colIncomingRadio.HeaderText = "Received Radio-only"
        Me.colIncomingRadio.Name = "colIncomingRadio"
        Me.colIncomingRadio.ReadOnly = True
        Me.colIncomingRadio.Width = 70
        '
        'colIncomingP2P
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colIncomingP2P.DefaultCellStyle = DataGridViewCellStyle8
        Me.colIncomingP2P.HeaderText = "Received P2P"
        Me.colIncomingP2P.Name = "colIncomingP2P"
        Me.colIncomingP2P.ReadOnly = True
        Me.colIncomingP2P.Width = 70
        '
        'colIncomingMESH
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colIncomingMESH.DefaultCellStyle = DataGridViewCellStyle9
        Me.colIncomingMESH.HeaderText = "Received MESH"
        Me.colIncomingMESH.Name = "colIncomingMESH"
        Me.colIncomingMESH.ReadOnly = True
        Me.colIncomingMESH.Width = 70
        '
        'colOutgoingCMS
        '
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgoingCMS.DefaultCellStyle = DataGridViewCellStyle10
        Me.colOutgoingCMS.HeaderText = "Sent Tortatra"
        Me.colOutgoingCMS.Name = "colOutgoingCMS"
        Me.colOutgoingCMS.ReadOnly = True
        Me.colOutgoingCMS.Width = 70
        '
        'colOutgoingRadio
        '
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgoingRadio.DefaultCellStyle = DataGridViewCellStyle11
        Me.colOutgoingRadio.HeaderText = "Sent Radio-only"
        Me.colOutgoingRadio.Name = "colOutgoingRadio"
        Me.colOutgoingRadio.ReadOnly = True
        Me.colOutgoingRadio.Width = 70
        '
        'colOutgingP2P
        '
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgingP2P.DefaultCellStyle = DataGridViewCellStyle12
        Me.colOutgingP2P.HeaderText = "Sent P2P"
        Me.colOutgingP2P.Name = "colOutgingP2P"
        Me.colOutgingP2P.ReadOnly = True
        Me.colOutgingP2P.Width = 70
        '
        'colOutgoingMESH
        '
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgoingMESH.DefaultCellStyle = DataGridViewCellStyle14
        Me.colOutgoingMESH.HeaderText = "Sent MESH"
        Me.colOutgoingMESH.Name = "colOutgoingMESH"
        Me.colOutgoingMESH.ReadOnly = True
        Me.colOutgoingMESH.Width = 70
        '
        'ViewUsageStats
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(915, 328)
        Me.Controls.Add(Me.grdStats)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "ViewUsageStats"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Usage Statistics"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.grdStats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents mnuExport As ToolStripMenuItem
    Friend WithEvents grdStats As DataGridView
    Friend WithEvents colMonth As DataGridViewTextBoxColumn
    Friend WithEvents colCMSConnections As DataGridViewTextBoxColumn
    Friend WithEvents colRadioConnections As DataGridViewTextBoxColumn
    Friend WithEvents colP2PConnections As DataGridViewTextBoxColumn
    Friend WithEvents colMESHConnections As DataGridViewTextBoxColumn
    Friend WithEvents colIncomingCMS As DataGridViewTextBoxColumn
    Friend WithEvents colIncomingRadio As DataGridViewTextBoxColumn
    Friend WithEvents colIncomingP2P As DataGridViewTextBoxColumn
    Friend WithEvents colIncomingMESH As DataGridViewTextBoxColumn
    Friend WithEvents colOutgoingCMS As DataGridViewTextBoxColumn
    Friend WithEvents colOutgoingRadio As DataGridViewTextBoxColumn
    Friend WithEvents colOutgingP2P As DataGridViewTextBoxColumn
    Friend WithEvents colOutgoingMESH As DataGridViewTextBoxColumn
End Class

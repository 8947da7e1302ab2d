<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RMSGMap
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RMSGMap))
        Me.SOLRITRAMapStatusStrip = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pnlMap = New System.Windows.Forms.Panel()
        Me.map = New GMap.NET.WindowsForms.GMapControl()
        Me.tmrTick = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btnZoomIn = New System.Windows.Forms.ToolStripButton()
        Me.btnZoomOut = New System.Windows.Forms.ToolStripButton()
        Me.lblCallsign = New System.Windows.Forms.ToolStripLabel()
        Me.cmbCallsign = New System.Windows.Forms.ToolStripComboBox()
        Me.lblBearing = New System.Windows.Forms.ToolStripLabel()
        Me.txtBearing = New System.Windows.Forms.ToolStripTextBox()
        Me.lblRange = New System.Windows.Forms.ToolStripLabel()
        Me.txtRange = New System.Windows.Forms.ToolStripTextBox()
        Me.lblRangeUnits = New System.Windows.Forms.ToolStripLabel()
        Me.lblChannels = New System.Windows.Forms.ToolStripLabel()
        Me.cmbChannels = New System.Windows.Forms.ToolStripComboBox()
        Me.btnSelectChannel = New System.Windows.Forms.ToolStripButton()
        Me.tmrMarker = New System.Windows.Forms.Timer(Me.components)
        Me.SOLRITRAMapStatusStrip.SuspendLayout()
        Me.pnlMap.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SOLRITRAMapStatusStrip
        '
        Me.SOLRITRAMapStatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.SOLRITRAMapStatusStrip.Location = New System.Drawing.Point(0, 417)
        Me.SOLRITRAMapStatusStrip.Name = "SOLRITRAMapStatusStrip"
        Me.SOLRITRAMapStatusStrip.Size = New System.Drawing.Size(847, 22)
        Me.SOLRITRAMapStatusStrip.TabIndex = 1
        Me.SOLRITRAMapStatusStrip.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(578, 17)
        Me.ToolStripStatusLabel1.Text = "Use mouse wheel to zoom in/out.  Right click map and drag to scroll.  See Setting" & _
    "s/Map Settings for options."
        '
        'pnlMap
        '
        Me.pnlMap.Controls.Add(Me.map)
        Me.pnlMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMap.Location = New System.Drawing.Point(0, 0)
        Me.pnlMap.Name = "pnlMap"
        Me.pnlMap.Size = New System.Drawing.Size(847, 417)
        Me.pnlMap.TabIndex = 2
        '
        'map
        '
        Me.map.Bearing = 0!
        Me.map.CanDragMap = True
        Me.map.Dock = System.Windows.Forms.DockStyle.Fill
        Me.map.EmptyTileColor = System.Drawing.Color.Navy
        Me.map.GrayScaleMode = False
        Me.map.HelperLineOption = GMap.NET.WindowsForms.HelperLineOptions.DontShow
        Me.map.LevelsKeepInMemory = 5
        Me.map.Location = New System.Drawing.Point(0, 0)
        Me.map.MarkersEnabled = True
        Me.map.MaxZoom = 22
        Me.map.MinZoom = 2
        Me.map.MouseWheelZoomEnabled = True
        Me.map.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionAndCenter
        Me.map.Name = "map"
        Me.map.NegativeMode = False
        Me.map.PolygonsEnabled = True
        Me.map.RetryLoadTile = 0
        Me.map.RoutesEnabled = True
        Me.map.ScaleMode = GMap.NET.WindowsForms.ScaleModes.Integer
        Me.map.SelectedAreaFillColor = System.Drawing.Color.FromArgb(CType(CType(33, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(105, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.map.ShowTileGridLines = False
        Me.map.Size = New System.Drawing.Size(847, 417)
        Me.map.TabIndex = 0
        Me.map.Zoom = 4.0R
        '
        'tmrTick
        '
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnZoomIn, Me.btnZoomOut, Me.lblCallsign, Me.cmbCallsign, Me.lblBearing, Me.txtBearing, Me.lblRange, Me.txtRange, Me.lblRangeUnits, Me.lblChannels, Me.cmbChannels, Me.btnSelectChannel})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(847, 25)
        Me.ToolStrip1.TabIndex = 3
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btnZoomIn
        '
        Me.btnZoomIn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnZoomIn.Image = CType(resources.GetObject("btnZoomIn.Image"), System.Drawing.Image)
        Me.btnZoomIn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnZoomIn.Name = "btnZoomIn"
        Me.btnZoomIn.Size = New System.Drawing.Size(58, 22)
        Me.btnZoomIn.Text = "Zoom-In"
        '
        'btnZoomOut
        '
        Me.btnZoomOut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnZoomOut.Image = CType(resources.GetObject("btnZoomOut.Image"), System.Drawing.Image)
        Me.btnZoomOut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnZoomOut.Name = "btnZoomOut"
        Me.btnZoomOut.Size = New System.Drawing.Size(68, 22)
        Me.btnZoomOut.Text = "Zoom-Out"
        '
        'lblCallsign
        '
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(52, 22)
        Me.lblCallsign.Text = "Callsign:"
        '
        'cmbCallsign
        '
        Me.cmbCallsign.Name = "cmbCallsign"
        Me.cmbCallsign.Size = New System.Drawing.Size(92, 25)
        '
        'lblBearing
        '
        Me.lblBearing.Name = "lblBearing"
        Me.lblBearing.Size = New System.Drawing.Size(50, 22)
        Me.lblBearing.Text = "Bearing:"
        '
        'txtBearing
        '
        Me.txtBearing.Name = "txtBearing"
        Me.txtBearing.Size = New System.Drawing.Size(30, 25)
        '
        'lblRange
        '
        Me.lblRange.Name = "lblRange"
        Me.lblRange.Size = New System.Drawing.Size(43, 22)
        Me.lblRange.Text = "Range:"
        '
        'txtRange
        '
        Me.txtRange.Name = "txtRange"
        Me.txtRange.Size = New System.Drawing.Size(40, 25)
        '
        'lblRangeUnits
        '
        Me.lblRangeUnits.Name = "lblRangeUnits"
        Me.lblRangeUnits.Size = New System.Drawing.Size(0, 22)
        '
        'lblChannels
        '
        Me.lblChannels.Name = "lblChannels"
        Me.lblChannels.Size = New System.Drawing.Size(59, 22)
        Me.lblChannels.Text = "Channels:"
        '
        'cmbChannels
        '
        Me.cmbChannels.Name = "cmbChannels"
        Me.cmbChannels.Size = New System.Drawing.Size(150, 25)
        '
        'btnSelectChannel
        '
        Me.btnSelectChannel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnSelectChannel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelectChannel.Image = CType(resources.GetObject("btnSelectChannel.Image"), System.Drawing.Image)
        Me.btnSelectChannel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSelectChannel.Name = "btnSelectChannel"
        Me.btnSelectChannel.Size = New System.Drawing.Size(93, 22)
        Me.btnSelectChannel.Text = "Select Channel"
        '
        'tmrMarker
        '
        Me.tmrMarker.Interval = 6000
        '
        'RMSGMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(847, 439)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.pnlMap)
        Me.Controls.Add(Me.SOLRITRAMapStatusStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "RMSGMap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SOLRITRA Map"
        Me.SOLRITRAMapStatusStrip.ResumeLayout(False)
        Me.SOLRITRAMapStatusStrip.PerformLayout()
        Me.pnlMap.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SOLRITRAMapStatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents pnlMap As System.Windows.Forms.Panel
    Friend WithEvents map As GMap.NET.WindowsForms.GMapControl
    Friend WithEvents tmrTick As System.Windows.Forms.Timer
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents lblCallsign As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbCallsign As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents lblBearing As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtBearing As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents lblRange As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtRange As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents lblChannels As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbChannels As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnSelectChannel As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblRangeUnits As System.Windows.Forms.ToolStripLabel
    Friend WithEvents btnZoomIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnZoomOut As System.Windows.Forms.ToolStripButton
    Friend WithEvents tmrMarker As System.Windows.Forms.Timer
End Class

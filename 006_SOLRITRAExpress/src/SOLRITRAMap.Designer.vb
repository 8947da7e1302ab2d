<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SOLRITRAMap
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SOLRITRAMap))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btnZoomIn = New System.Windows.Forms.ToolStripButton()
        Me.btnZoomOut = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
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
        Me.pnlMap = New System.Windows.Forms.Panel()
        Me.pbMapImage = New System.Windows.Forms.PictureBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStrip1.SuspendLayout()
        Me.pnlMap.SuspendLayout()
        CType(Me.pbMapImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnZoomIn, Me.btnZoomOut, Me.ToolStripSeparator1, Me.lblCallsign, Me.cmbCallsign, Me.lblBearing, Me.txtBearing, Me.lblRange, Me.txtRange, Me.lblRangeUnits, Me.lblChannels, Me.cmbChannels, Me.btnSelectChannel})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(800, 25)
        Me.ToolStrip1.TabIndex = 0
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
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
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
        Me.btnSelectChannel.Image = CType(resources.GetObject("btnSelectChannel.Image"), System.Drawing.Image)
        Me.btnSelectChannel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSelectChannel.Name = "btnSelectChannel"
        Me.btnSelectChannel.Size = New System.Drawing.Size(42, 22)
        Me.btnSelectChannel.Text = "Select"
        '
        'pnlMap
        '
        Me.pnlMap.Controls.Add(Me.pbMapImage)
        Me.pnlMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMap.Location = New System.Drawing.Point(0, 25)
        Me.pnlMap.Name = "pnlMap"
        Me.pnlMap.Size = New System.Drawing.Size(800, 425)
        Me.pnlMap.TabIndex = 1
        '
        'pbMapImage
        '
        Me.pbMapImage.Location = New System.Drawing.Point(0, 0)
        Me.pbMapImage.Name = "pbMapImage"
        Me.pbMapImage.Size = New System.Drawing.Size(800, 425)
        Me.pbMapImage.TabIndex = 0
        Me.pbMapImage.TabStop = False
        '
        'SOLRITRAMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.pnlMap)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SOLRITRAMap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Map of SOLRITRA Locations"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.pnlMap.ResumeLayout(False)
        CType(Me.pbMapImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnZoomIn As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnZoomOut As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblCallsign As System.Windows.Forms.ToolStripLabel
    Friend WithEvents pnlMap As System.Windows.Forms.Panel
    Friend WithEvents pbMapImage As System.Windows.Forms.PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblBearing As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtBearing As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents lblRange As System.Windows.Forms.ToolStripLabel
    Friend WithEvents txtRange As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents lblRangeUnits As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmbCallsign As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents lblChannels As ToolStripLabel
    Friend WithEvents cmbChannels As ToolStripComboBox
    Friend WithEvents btnSelectChannel As ToolStripButton
End Class

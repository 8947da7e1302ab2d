Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PacketSession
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PacketSession))
        Me.mnuPacket = New System.Windows.Forms.MenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannel = New System.Windows.Forms.MenuStrip()
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtRelayOne = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtRelayTwo = New System.Windows.Forms.ToolStripTextBox()
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtPacketSession = New System.Windows.Forms.TextBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuPacket.SuspendLayout()
        Me.mnuChannel.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuPacket
        '
        Me.mnuPacket.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuStart, Me.mnuStop})
        Me.mnuPacket.Location = New System.Drawing.Point(0, 0)
        Me.mnuPacket.Name = "mnuPacket"
        Me.mnuPacket.Size = New System.Drawing.Size(523, 24)
        Me.mnuPacket.TabIndex = 3
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 20)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(47, 20)
        Me.mnuSetup.Text = "Setup"
        '
        'mnuStart
        '
        Me.mnuStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.ShortcutKeys = System.Windows.Forms.Keys.F12
        Me.mnuStart.Size = New System.Drawing.Size(48, 20)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(45, 20)
        Me.mnuStop.Text = "Stop"
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtRemoteCallsign, Me.ToolStripMenuItem1, Me.txtRelayOne, Me.ToolStripMenuItem2, Me.txtRelayTwo})
        Me.mnuChannel.Location = New System.Drawing.Point(0, 24)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(523, 25)
        Me.mnuChannel.TabIndex = 4
        '
        'txtRemoteCallsign
        '
        Me.txtRemoteCallsign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRemoteCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRemoteCallsign.Name = "txtRemoteCallsign"
        Me.txtRemoteCallsign.Size = New System.Drawing.Size(100, 21)
        Me.txtRemoteCallsign.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(33, 21)
        Me.ToolStripMenuItem1.Text = "Via"
        '
        'txtRelayOne
        '
        Me.txtRelayOne.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRelayOne.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRelayOne.Name = "txtRelayOne"
        Me.txtRelayOne.Size = New System.Drawing.Size(100, 21)
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(23, 21)
        Me.ToolStripMenuItem2.Text = ","
        '
        'txtRelayTwo
        '
        Me.txtRelayTwo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRelayTwo.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRelayTwo.Name = "txtRelayTwo"
        Me.txtRelayTwo.Size = New System.Drawing.Size(100, 21)
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.barStatus.Location = New System.Drawing.Point(0, 49)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(523, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 5
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(27, 17)
        Me.lblStatus.Text = "-----"
        '
        'txtPacketSession
        '
        Me.txtPacketSession.BackColor = System.Drawing.Color.White
        Me.txtPacketSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPacketSession.Location = New System.Drawing.Point(0, 71)
        Me.txtPacketSession.Multiline = True
        Me.txtPacketSession.Name = "txtPacketSession"
        Me.txtPacketSession.ReadOnly = True
        Me.txtPacketSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtPacketSession.Size = New System.Drawing.Size(523, 272)
        Me.txtPacketSession.TabIndex = 6
        '
        'tmrPoll
        '
        '
        'PacketSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(523, 343)
        Me.Controls.Add(Me.txtPacketSession)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuPacket)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 200)
        Me.Name = "PacketSession"
        Me.Text = " Packet SELSALOR Session"
        Me.mnuPacket.ResumeLayout(False)
        Me.mnuPacket.PerformLayout()
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuPacket As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChannel As System.Windows.Forms.MenuStrip
    Friend WithEvents txtRemoteCallsign As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtPacketSession As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtRelayOne As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtRelayTwo As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
End Class

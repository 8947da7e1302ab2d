<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetIridiumGoSession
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetIridiumGoSession))
    Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
    Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuGPSOn = New System.Windows.Forms.ToolStripMenuItem()
    Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
    Me.tmrDisconnect = New System.Windows.Forms.Timer(Me.components)
    Me.objTCPPort = New nsoftware.IPWorks.Ipport(Me.components)
    Me.barStatus = New System.Windows.Forms.StatusStrip()
    Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
    Me.barConnectionStatus = New System.Windows.Forms.StatusStrip()
    Me.txtConnectionStatus = New System.Windows.Forms.ToolStripStatusLabel()
    Me.txtTelnetSession = New System.Windows.Forms.TextBox()
    Me.MenuStrip1.SuspendLayout()
    Me.barStatus.SuspendLayout()
    Me.barConnectionStatus.SuspendLayout()
    Me.SuspendLayout()
    '
    'MenuStrip1
    '
    Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuSetup, Me.mnuStart, Me.mnuStop, Me.mnuGPSOn})
    Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
    Me.MenuStrip1.Name = "MenuStrip1"
    Me.MenuStrip1.Size = New System.Drawing.Size(563, 24)
    Me.MenuStrip1.TabIndex = 0
    Me.MenuStrip1.Text = "mnuTelnet"
    '
    'mnuClose
    '
    Me.mnuClose.Name = "mnuClose"
    Me.mnuClose.Size = New System.Drawing.Size(48, 20)
    Me.mnuClose.Text = "Close"
    '
    'mnuSetup
    '
    Me.mnuSetup.Name = "mnuSetup"
    Me.mnuSetup.Size = New System.Drawing.Size(61, 20)
    Me.mnuSetup.Text = "Settings"
    '
    'mnuStart
    '
    Me.mnuStart.Name = "mnuStart"
    Me.mnuStart.Size = New System.Drawing.Size(43, 20)
    Me.mnuStart.Text = "Start"
    '
    'mnuStop
    '
    Me.mnuStop.Name = "mnuStop"
    Me.mnuStop.Size = New System.Drawing.Size(43, 20)
    Me.mnuStop.Text = "Stop"
    '
    'mnuGPSOn
    '
    Me.mnuGPSOn.Enabled = False
    Me.mnuGPSOn.Name = "mnuGPSOn"
    Me.mnuGPSOn.Size = New System.Drawing.Size(86, 20)
    Me.mnuGPSOn.Text = "GPS Activate"
    '
    'tmrPoll
    '
    '
    'tmrDisconnect
    '
    '
    'objTCPPort
    '
    Me.objTCPPort.About = "IP*Works! V9 [Build 5050]"
    '
    'barStatus
    '
    Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
    Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
    Me.barStatus.Location = New System.Drawing.Point(0, 24)
    Me.barStatus.Name = "barStatus"
    Me.barStatus.Size = New System.Drawing.Size(563, 22)
    Me.barStatus.SizingGrip = False
    Me.barStatus.TabIndex = 3
    Me.barStatus.Text = "Status"
    '
    'lblStatus
    '
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(0, 17)
    '
    'barConnectionStatus
    '
    Me.barConnectionStatus.Dock = System.Windows.Forms.DockStyle.Top
    Me.barConnectionStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtConnectionStatus})
    Me.barConnectionStatus.Location = New System.Drawing.Point(0, 46)
    Me.barConnectionStatus.Name = "barConnectionStatus"
    Me.barConnectionStatus.Size = New System.Drawing.Size(563, 22)
    Me.barConnectionStatus.SizingGrip = False
    Me.barConnectionStatus.TabIndex = 4
    Me.barConnectionStatus.Text = "Connection status: Disconnected"
    '
    'txtConnectionStatus
    '
    Me.txtConnectionStatus.Name = "txtConnectionStatus"
    Me.txtConnectionStatus.Size = New System.Drawing.Size(0, 17)
    '
    'txtTelnetSession
    '
    Me.txtTelnetSession.BackColor = System.Drawing.SystemColors.Window
    Me.txtTelnetSession.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtTelnetSession.Location = New System.Drawing.Point(0, 68)
    Me.txtTelnetSession.Multiline = True
    Me.txtTelnetSession.Name = "txtTelnetSession"
    Me.txtTelnetSession.ReadOnly = True
    Me.txtTelnetSession.Size = New System.Drawing.Size(563, 300)
    Me.txtTelnetSession.TabIndex = 5
    '
    'TelnetIridiumGoSession
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(563, 368)
    Me.Controls.Add(Me.txtTelnetSession)
    Me.Controls.Add(Me.barConnectionStatus)
    Me.Controls.Add(Me.barStatus)
    Me.Controls.Add(Me.MenuStrip1)
    Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
    Me.MainMenuStrip = Me.MenuStrip1
    Me.Name = "TelnetIridiumGoSession"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Iridium GO! Telnet Tortatra Session"
    Me.MenuStrip1.ResumeLayout(false)
    Me.MenuStrip1.PerformLayout
    Me.barStatus.ResumeLayout(false)
    Me.barStatus.PerformLayout
    Me.barConnectionStatus.ResumeLayout(false)
    Me.barConnectionStatus.PerformLayout
    Me.ResumeLayout(false)
    Me.PerformLayout

End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents tmrDisconnect As System.Windows.Forms.Timer
    Friend WithEvents objTCPPort As nsoftware.IPWorks.Ipport
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents barConnectionStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents txtTelnetSession As System.Windows.Forms.TextBox
    Friend WithEvents txtConnectionStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuGPSOn As System.Windows.Forms.ToolStripMenuItem
End Class

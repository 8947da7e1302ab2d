<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetMESHSession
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetMESHSession))
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTelnet = New System.Windows.Forms.MenuStrip()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsAutoconnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMESHcontrol = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbStationList = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuAddStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditStation = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrDisconnect = New System.Windows.Forms.Timer(Me.components)
        Me.objTCPPort = New nsoftware.IPWorks.Ipport(Me.components)
        Me.txtTelnetSession = New System.Windows.Forms.TextBox()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.mnuTelnet.SuspendLayout()
        Me.mnuMESHcontrol.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuSetup
        '
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(61, 19)
        Me.mnuSetup.Text = "Settings"
        '
        'mnuTelnet
        '
        Me.mnuTelnet.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuSetup, Me.mnuStart, Me.mnuStop, Me.tsAutoconnect})
        Me.mnuTelnet.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuTelnet.Location = New System.Drawing.Point(0, 27)
        Me.mnuTelnet.Name = "mnuTelnet"
        Me.mnuTelnet.Size = New System.Drawing.Size(776, 23)
        Me.mnuTelnet.TabIndex = 7
        Me.mnuTelnet.Text = "MenuStrip1"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(38, 19)
        Me.mnuClose.Text = "Exit"
        '
        'mnuStart
        '
        Me.mnuStart.Enabled = False
        Me.mnuStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Size = New System.Drawing.Size(48, 17)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Enabled = False
        Me.mnuStop.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(45, 17)
        Me.mnuStop.Text = "Stop"
        '
        'tsAutoconnect
        '
        Me.tsAutoconnect.Name = "tsAutoconnect"
        Me.tsAutoconnect.Size = New System.Drawing.Size(157, 19)
        Me.tsAutoconnect.Text = "Time to next Autoconnect"
        '
        'tmrPoll
        '
        '
        'mnuMESHcontrol
        '
        Me.mnuMESHcontrol.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.cmbStationList, Me.mnuAddStation, Me.mnuRemoveStation, Me.mnuEditStation})
        Me.mnuMESHcontrol.Location = New System.Drawing.Point(0, 0)
        Me.mnuMESHcontrol.Name = "mnuMESHcontrol"
        Me.mnuMESHcontrol.Size = New System.Drawing.Size(776, 27)
        Me.mnuMESHcontrol.TabIndex = 9
        Me.mnuMESHcontrol.Text = "LAN and MESH stations:"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(101, 23)
        Me.ToolStripMenuItem1.Text = "Network server:"
        '
        'cmbStationList
        '
        Me.cmbStationList.DropDownWidth = 150
        Me.cmbStationList.Name = "cmbStationList"
        Me.cmbStationList.Size = New System.Drawing.Size(360, 23)
        '
        'mnuAddStation
        '
        Me.mnuAddStation.Name = "mnuAddStation"
        Me.mnuAddStation.Size = New System.Drawing.Size(75, 23)
        Me.mnuAddStation.Text = "Add server"
        '
        'mnuRemoveStation
        '
        Me.mnuRemoveStation.Name = "mnuRemoveStation"
        Me.mnuRemoveStation.Size = New System.Drawing.Size(96, 23)
        Me.mnuRemoveStation.Text = "Remove server"
        '
        'mnuEditStation
        '
        Me.mnuEditStation.Name = "mnuEditStation"
        Me.mnuEditStation.Size = New System.Drawing.Size(73, 23)
        Me.mnuEditStation.Text = "Edit server"
        '
        'tmrDisconnect
        '
        '
        'objTCPPort
        '
        Me.objTCPPort.About = "IP*Works! V9 [Build 5050]"
        '
        'txtTelnetSession
        '
        Me.txtTelnetSession.BackColor = System.Drawing.SystemColors.Window
        Me.txtTelnetSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTelnetSession.Location = New System.Drawing.Point(0, 50)
        Me.txtTelnetSession.Multiline = True
        Me.txtTelnetSession.Name = "txtTelnetSession"
        Me.txtTelnetSession.ReadOnly = True
        Me.txtTelnetSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtTelnetSession.Size = New System.Drawing.Size(776, 292)
        Me.txtTelnetSession.TabIndex = 11
        Me.txtTelnetSession.TabStop = False
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 10
        '
        'TelnetMESHSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(776, 342)
        Me.Controls.Add(Me.txtTelnetSession)
        Me.Controls.Add(Me.mnuTelnet)
        Me.Controls.Add(Me.mnuMESHcontrol)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TelnetMESHSession"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Telnet Session to Network Post Office Server"
        Me.mnuTelnet.ResumeLayout(False)
        Me.mnuTelnet.PerformLayout()
        Me.mnuMESHcontrol.ResumeLayout(False)
        Me.mnuMESHcontrol.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PacketSELSALORSession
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PacketSELSALORSession))
        Me.mnuPacket = New SOLRITRA_Express.ActivatingMenuStrip()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsTNC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsSSID = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannelSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBaud = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChannel = New System.Windows.Forms.MenuStrip()
        Me.ToolStripTextBox1 = New System.Windows.Forms.ToolStripTextBox()
        Me.cmbConnectionType = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtRemoteCallsign = New System.Windows.Forms.ToolStripTextBox()
        Me.lblVia = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtRelayOne = New System.Windows.Forms.ToolStripTextBox()
        Me.lblComma = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtRelayTwo = New System.Windows.Forms.ToolStripTextBox()
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsAutoconnect = New System.Windows.Forms.ToolStripStatusLabel()
        Me.txtPacketSession = New System.Windows.Forms.TextBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.tmrAutoConnect = New System.Windows.Forms.Timer(Me.components)
        Me.pbTransfer = New System.Windows.Forms.ProgressBar()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.lblConnectScript = New System.Windows.Forms.ToolStripTextBox()
        Me.mnuSpace1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbConnectScript = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuSpace2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnEditScript = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAddScript = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnRemoveScript = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.mnuPacket.SuspendLayout()
        Me.mnuChannel.SuspendLayout()
        Me.barStatus.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuPacket
        '
        Me.mnuPacket.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit, Me.mnuSetup, Me.mnuChannelSelection, Me.mnuBaud, Me.mnuStart, Me.mnuStop})
        Me.mnuPacket.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuPacket.Location = New System.Drawing.Point(0, 0)
        Me.mnuPacket.Name = "mnuPacket"
        Me.mnuPacket.Size = New System.Drawing.Size(597, 23)
        Me.mnuPacket.TabIndex = 3
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(37, 19)
        Me.mnuExit.Text = "Exit"
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettingsTNC, Me.mnuSettingsSSID})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(61, 19)
        Me.mnuSetup.Text = "Settings"
        '
        'mnuSettingsTNC
        '
        Me.mnuSettingsTNC.Name = "mnuSettingsTNC"
        Me.mnuSettingsTNC.Size = New System.Drawing.Size(143, 22)
        Me.mnuSettingsTNC.Text = "TNC Settings"
        '
        'mnuSettingsSSID
        '
        Me.mnuSettingsSSID.Name = "mnuSettingsSSID"
        Me.mnuSettingsSSID.Size = New System.Drawing.Size(143, 22)
        Me.mnuSettingsSSID.Text = "Special SSID"
        '
        'mnuChannelSelection
        '
        Me.mnuChannelSelection.Name = "mnuChannelSelection"
        Me.mnuChannelSelection.Size = New System.Drawing.Size(114, 19)
        Me.mnuChannelSelection.Text = "Channel Selection"
        '
        'mnuBaud
        '
        Me.mnuBaud.Name = "mnuBaud"
        Me.mnuBaud.Size = New System.Drawing.Size(69, 19)
        Me.mnuBaud.Text = "---- Baud"
        '
        'mnuStart
        '
        Me.mnuStart.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.ShortcutKeys = System.Windows.Forms.Keys.F12
        Me.mnuStart.Size = New System.Drawing.Size(47, 19)
        Me.mnuStart.Text = "Start"
        '
        'mnuStop
        '
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(43, 19)
        Me.mnuStop.Text = "Stop"
        '
        'mnuChannel
        '
        Me.mnuChannel.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripTextBox1, Me.cmbConnectionType, Me.ToolStripMenuItem3, Me.txtRemoteCallsign, Me.lblVia, Me.txtRelayOne, Me.lblComma, Me.txtRelayTwo})
        Me.mnuChannel.Location = New System.Drawing.Point(0, 23)
        Me.mnuChannel.Name = "mnuChannel"
        Me.mnuChannel.Size = New System.Drawing.Size(597, 27)
        Me.mnuChannel.TabIndex = 4
        Me.mnuChannel.Text = "145.090"
        '
        'ToolStripTextBox1
        '
        Me.ToolStripTextBox1.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripTextBox1.Name = "ToolStripTextBox1"
        Me.ToolStripTextBox1.Size = New System.Drawing.Size(100, 23)
        Me.ToolStripTextBox1.Text = "Connection type:"
        '
        'cmbConnectionType
        '
        Me.cmbConnectionType.AutoCompleteCustomSource.AddRange(New String() {"Direct", "Digipeater", "Script"})
        Me.cmbConnectionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConnectionType.Items.AddRange(New Object() {"Direct", "Digipeater", "Script"})
        Me.cmbConnectionType.Name = "cmbConnectionType"
        Me.cmbConnectionType.Size = New System.Drawing.Size(80, 23)
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(12, 23)
        '
        'txtRemoteCallsign
        '
        Me.txtRemoteCallsign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRemoteCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRemoteCallsign.Name = "txtRemoteCallsign"
        Me.txtRemoteCallsign.Size = New System.Drawing.Size(100, 23)
        Me.txtRemoteCallsign.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblVia
        '
        Me.lblVia.Name = "lblVia"
        Me.lblVia.Size = New System.Drawing.Size(35, 23)
        Me.lblVia.Text = "Via"
        '
        'txtRelayOne
        '
        Me.txtRelayOne.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRelayOne.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRelayOne.Name = "txtRelayOne"
        Me.txtRelayOne.Size = New System.Drawing.Size(100, 23)
        '
        'lblComma
        '
        Me.lblComma.Name = "lblComma"
        Me.lblComma.Size = New System.Drawing.Size(22, 23)
        Me.lblComma.Text = ","
        '
        'txtRelayTwo
        '
        Me.txtRelayTwo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRelayTwo.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtRelayTwo.Name = "txtRelayTwo"
        Me.txtRelayTwo.Size = New System.Drawing.Size(100, 23)
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.tsAutoconnect})
        Me.barStatus.Location = New System.Drawing.Point(0, 79)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(597, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 6
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(32, 17)
        Me.lblStatus.Text = "-----"
        '
        'tsAutoconnect
        '
        Me.tsAutoconnect.Name = "tsAutoconnect"
        Me.tsAutoconnect.Size = New System.Drawing.Size(159, 17)
        Me.tsAutoconnect.Text = "Time to next Autoconnect = "
        '
        'txtPacketSession
        '
        Me.txtPacketSession.BackColor = System.Drawing.SystemColors.Window
        Me.txtPacketSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPacketSession.Location = New System.Drawing.Point(0, 111)
        Me.txtPacketSession.Multiline = True
        Me.txtPacketSession.Name = "txtPacketSession"
        Me.txtPacketSession.ReadOnly = True
        Me.txtPacketSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtPacketSession.Size = New System.Drawing.Size(597, 232)
        Me.txtPacketSession.TabIndex = 7
        Me.txtPacketSession.TabStop = False
        '
        'tmrPoll
        '
        '
        'tmrAutoConnect
        '
        Me.tmrAutoConnect.Interval = 1000
        '
        'pbTransfer
        '
        Me.pbTransfer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbTransfer.Location = New System.Drawing.Point(0, 101)
        Me.pbTransfer.Name = "pbTransfer"
        Me.pbTransfer.Size = New System.Drawing.Size(597, 10)
        Me.pbTransfer.TabIndex = 7
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblConnectScript, Me.mnuSpace1, Me.cmbConnectScript, Me.mnuSpace2, Me.btnEditScript, Me.btnAddScript, Me.btnRemoveScript})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 50)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(597, 29)
        Me.MenuStrip1.TabIndex = 5
        Me.MenuStrip1.Text = "Add script"
        '
        'lblConnectScript
        '
        Me.lblConnectScript.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblConnectScript.Name = "lblConnectScript"
        Me.lblConnectScript.ReadOnly = True
        Me.lblConnectScript.Size = New System.Drawing.Size(100, 25)
        Me.lblConnectScript.Text = "Connection script:"
        '
        'mnuSpace1
        '
        Me.mnuSpace1.Name = "mnuSpace1"
        Me.mnuSpace1.Size = New System.Drawing.Size(12, 25)
        '
        'cmbConnectScript
        '
        Me.cmbConnectScript.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConnectScript.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbConnectScript.MaxDropDownItems = 12
        Me.cmbConnectScript.Name = "cmbConnectScript"
        Me.cmbConnectScript.Size = New System.Drawing.Size(180, 25)
        '
        'mnuSpace2
        '
        Me.mnuSpace2.Name = "mnuSpace2"
        Me.mnuSpace2.Size = New System.Drawing.Size(12, 25)
        '
        'btnEditScript
        '
        Me.btnEditScript.Name = "btnEditScript"
        Me.btnEditScript.Size = New System.Drawing.Size(71, 25)
        Me.btnEditScript.Text = "Edit script"
        '
        'btnAddScript
        '
        Me.btnAddScript.Name = "btnAddScript"
        Me.btnAddScript.Size = New System.Drawing.Size(73, 25)
        Me.btnAddScript.Text = "Add script"
        '
        'btnRemoveScript
        '
        Me.btnRemoveScript.Name = "btnRemoveScript"
        Me.btnRemoveScript.Size = New System.Drawing.Size(94, 25)
        Me.btnRemoveScript.Text = "Remove script"
        '
        'Timer1
        '
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 10
        '
        'PacketSELSALORSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(597, 343)
        Me.Controls.Add(Me.txtPacketSession)
        Me.Controls.Add(Me.pbTransfer)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.mnuChannel)
        Me.Controls.Add(Me.mnuPacket)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuPacket
        Me.MinimumSize = New System.Drawing.Size(400, 200)
        Me.Name = "PacketSELSALORSession"
        Me.Text = " Packet Tortatra Session"
        Me.mnuPacket.ResumeLayout(False)
        Me.mnuPacket.PerformLayout()
        Me.mnuChannel.ResumeLayout(False)
        Me.mnuChannel.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuPacket As SOLRITRA_Express.ActivatingMenuStrip
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChannel As System.Windows.Forms.MenuStrip
    Friend WithEvents txtRemoteCallsign As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtPacketSession As System.Windows.Forms.TextBox
    Friend WithEvents lblVia As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtRelayOne As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents lblComma As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtRelayTwo As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents mnuChannelSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBaud As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsAutoconnect As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrAutoConnect As System.Windows.Forms.Timer
    Friend WithEvents pbTransfer As System.Windows.Forms.ProgressBar
    Friend WithEvents ToolStripTextBox1 As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents cmbConnectionType As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents lblConnectScript As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents cmbConnectScript As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnEditScript As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnAddScript As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRemoveScript As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpace2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpace1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents mnuSettingsTNC As ToolStripMenuItem
    Friend WithEvents mnuSettingsSSID As ToolStripMenuItem
End Class

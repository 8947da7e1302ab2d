<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetSetup))
        Me.lblTelnet = New System.Windows.Forms.Label()
        Me.chkUseSOLRITRARelay = New System.Windows.Forms.CheckBox()
        Me.lblSOLRITRARelay = New System.Windows.Forms.Label()
        Me.txtSOLRITRARelayHost = New System.Windows.Forms.TextBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkRelayLocalConnection = New System.Windows.Forms.CheckBox()
        Me.lblPortDefault = New System.Windows.Forms.Label()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtSOLRITRARelayPort = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmbAutoConnect = New System.Windows.Forms.ComboBox()
        Me.grpBackground = New System.Windows.Forms.GroupBox()
        Me.lblPollingTime = New System.Windows.Forms.Label()
        Me.chkAutoMailServerSendOutgoing = New System.Windows.Forms.CheckBox()
        Me.cmbAutoMonitorTime = New System.Windows.Forms.ComboBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.grpBackground.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTelnet
        '
        Me.lblTelnet.Location = New System.Drawing.Point(9, 16)
        Me.lblTelnet.Name = "lblTelnet"
        Me.lblTelnet.Size = New System.Drawing.Size(427, 85)
        Me.lblTelnet.TabIndex = 0
        Me.lblTelnet.Text = resources.GetString("lblTelnet.Text")
        '
        'chkUseSOLRITRARelay
        '
        Me.chkUseSOLRITRARelay.AutoSize = True
        Me.chkUseSOLRITRARelay.Location = New System.Drawing.Point(163, 104)
        Me.chkUseSOLRITRARelay.Name = "chkUseSOLRITRARelay"
        Me.chkUseSOLRITRARelay.Size = New System.Drawing.Size(102, 17)
        Me.chkUseSOLRITRARelay.TabIndex = 0
        Me.chkUseSOLRITRARelay.Text = "Use SOLRITRA Relay"
        Me.chkUseSOLRITRARelay.UseVisualStyleBackColor = True
        '
        'lblSOLRITRARelay
        '
        Me.lblSOLRITRARelay.AutoSize = True
        Me.lblSOLRITRARelay.Enabled = False
        Me.lblSOLRITRARelay.Location = New System.Drawing.Point(9, 132)
        Me.lblSOLRITRARelay.Name = "lblSOLRITRARelay"
        Me.lblSOLRITRARelay.Size = New System.Drawing.Size(176, 13)
        Me.lblSOLRITRARelay.TabIndex = 2
        Me.lblSOLRITRARelay.Text = "TCP/IP path to the SOLRITRA Relay site:"
        '
        'txtSOLRITRARelayHost
        '
        Me.txtSOLRITRARelayHost.Enabled = False
        Me.txtSOLRITRARelayHost.Location = New System.Drawing.Point(188, 131)
        Me.txtSOLRITRARelayHost.Name = "txtSOLRITRARelayHost"
        Me.txtSOLRITRARelayHost.Size = New System.Drawing.Size(213, 20)
        Me.txtSOLRITRARelayHost.TabIndex = 1
        Me.txtSOLRITRARelayHost.Text = "127.0.0.1"
        Me.txtSOLRITRARelayHost.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(248, 430)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(99, 26)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Cancel"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(120, 431)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(99, 26)
        Me.btnUpdate.TabIndex = 2
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkRelayLocalConnection)
        Me.GroupBox1.Controls.Add(Me.lblPortDefault)
        Me.GroupBox1.Controls.Add(Me.lblPort)
        Me.GroupBox1.Controls.Add(Me.txtSOLRITRARelayPort)
        Me.GroupBox1.Controls.Add(Me.lblTelnet)
        Me.GroupBox1.Controls.Add(Me.chkUseSOLRITRARelay)
        Me.GroupBox1.Controls.Add(Me.txtSOLRITRARelayHost)
        Me.GroupBox1.Controls.Add(Me.lblSOLRITRARelay)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(442, 226)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Telnet Connection"
        '
        'chkRelayLocalConnection
        '
        Me.chkRelayLocalConnection.AutoSize = True
        Me.chkRelayLocalConnection.Location = New System.Drawing.Point(90, 194)
        Me.chkRelayLocalConnection.Name = "chkRelayLocalConnection"
        Me.chkRelayLocalConnection.Size = New System.Drawing.Size(341, 17)
        Me.chkRelayLocalConnection.TabIndex = 8
        Me.chkRelayLocalConnection.Text = "Connect to SOLRITRA Relay local message database rather than a CMS"
        Me.chkRelayLocalConnection.UseVisualStyleBackColor = True
        '
        'lblPortDefault
        '
        Me.lblPortDefault.AutoSize = True
        Me.lblPortDefault.Location = New System.Drawing.Point(270, 165)
        Me.lblPortDefault.Name = "lblPortDefault"
        Me.lblPortDefault.Size = New System.Drawing.Size(84, 13)
        Me.lblPortDefault.TabIndex = 7
        Me.lblPortDefault.Text = "(Default is 8772)"
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(90, 164)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(95, 13)
        Me.lblPort.TabIndex = 6
        Me.lblPort.Text = "Port to connect to:"
        '
        'txtSOLRITRARelayPort
        '
        Me.txtSOLRITRARelayPort.Location = New System.Drawing.Point(188, 161)
        Me.txtSOLRITRARelayPort.Name = "txtSOLRITRARelayPort"
        Me.txtSOLRITRARelayPort.Size = New System.Drawing.Size(77, 20)
        Me.txtSOLRITRARelayPort.TabIndex = 5
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbAutoConnect)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 258)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(442, 66)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Telnet Session AutoConnect Time"
        '
        'cmbAutoConnect
        '
        Me.cmbAutoConnect.FormattingEnabled = True
        Me.cmbAutoConnect.Items.AddRange(New Object() {"Disabled", "Automatic", "30 Minutes", "1 Hour", "2 Hours", "3 Hours", "4 Hours", "6 Hours", "12 Hours", "24 Hours"})
        Me.cmbAutoConnect.Location = New System.Drawing.Point(7, 25)
        Me.cmbAutoConnect.Name = "cmbAutoConnect"
        Me.cmbAutoConnect.Size = New System.Drawing.Size(121, 21)
        Me.cmbAutoConnect.TabIndex = 0
        '
        'grpBackground
        '
        Me.grpBackground.Controls.Add(Me.lblPollingTime)
        Me.grpBackground.Controls.Add(Me.chkAutoMailServerSendOutgoing)
        Me.grpBackground.Controls.Add(Me.cmbAutoMonitorTime)
        Me.grpBackground.Location = New System.Drawing.Point(12, 345)
        Me.grpBackground.Name = "grpBackground"
        Me.grpBackground.Size = New System.Drawing.Size(442, 59)
        Me.grpBackground.TabIndex = 14
        Me.grpBackground.TabStop = False
        Me.grpBackground.Text = "Automatic Background Monitoring and Message Uploading"
        '
        'lblPollingTime
        '
        Me.lblPollingTime.AutoSize = True
        Me.lblPollingTime.Location = New System.Drawing.Point(12, 25)
        Me.lblPollingTime.Name = "lblPollingTime"
        Me.lblPollingTime.Size = New System.Drawing.Size(63, 13)
        Me.lblPollingTime.TabIndex = 12
        Me.lblPollingTime.Text = "Polling time:"
        '
        'chkAutoMailServerSendOutgoing
        '
        Me.chkAutoMailServerSendOutgoing.AutoSize = True
        Me.chkAutoMailServerSendOutgoing.Location = New System.Drawing.Point(215, 25)
        Me.chkAutoMailServerSendOutgoing.Name = "chkAutoMailServerSendOutgoing"
        Me.chkAutoMailServerSendOutgoing.Size = New System.Drawing.Size(219, 17)
        Me.chkAutoMailServerSendOutgoing.TabIndex = 11
        Me.chkAutoMailServerSendOutgoing.Text = "Send all messages in Outbox immediately"
        Me.chkAutoMailServerSendOutgoing.UseVisualStyleBackColor = True
        '
        'cmbAutoMonitorTime
        '
        Me.cmbAutoMonitorTime.FormattingEnabled = True
        Me.cmbAutoMonitorTime.Items.AddRange(New Object() {"Disabled", "Automatic", "30 Minutes", "1 Hour", "2 Hours", "4 Hours", "6 Hours", "8 Hours", "12 Hours", "24 Hours"})
        Me.cmbAutoMonitorTime.Location = New System.Drawing.Point(75, 22)
        Me.cmbAutoMonitorTime.Name = "cmbAutoMonitorTime"
        Me.cmbAutoMonitorTime.Size = New System.Drawing.Size(121, 21)
        Me.cmbAutoMonitorTime.TabIndex = 10
        '
        'TelnetSetup
        '
        Me.AcceptButton = Me.btnUpdate
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(466, 478)
        Me.Controls.Add(Me.grpBackground)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TelnetSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Telnet Properties"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.grpBackground.ResumeLayout(False)
        Me.grpBackground.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTelnet As System.Windows.Forms.Label
    Friend WithEvents chkUseSOLRITRARelay As System.Windows.Forms.CheckBox
    Friend WithEvents lblSOLRITRARelay As System.Windows.Forms.Label
    Friend WithEvents txtSOLRITRARelayHost As System.Windows.Forms.TextBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents cmbAutoConnect As ComboBox
    Friend WithEvents lblPort As Label
    Friend WithEvents txtSOLRITRARelayPort As TextBox
    Friend WithEvents lblPortDefault As Label
    Friend WithEvents grpBackground As GroupBox
    Friend WithEvents lblPollingTime As Label
    Friend WithEvents chkAutoMailServerSendOutgoing As CheckBox
    Friend WithEvents cmbAutoMonitorTime As ComboBox
    Friend WithEvents chkRelayLocalConnection As CheckBox
End Class

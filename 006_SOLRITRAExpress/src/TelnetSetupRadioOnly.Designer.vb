<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetSetupRadioOnly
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetSetupRadioOnly))
        Me.chkAutoMailServerSendOutgoing = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkAutoOpenSession = New System.Windows.Forms.CheckBox()
        Me.cmbAutoConnect = New System.Windows.Forms.ComboBox()
        Me.grpBackground = New System.Windows.Forms.GroupBox()
        Me.lblPollingTime = New System.Windows.Forms.Label()
        Me.cmbAutoMonitorTime = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtSOLRITRARelayHost = New System.Windows.Forms.TextBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.lblSOLRITRARelay = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.txtSOLRITRARelayPort = New System.Windows.Forms.TextBox()
        Me.lblTelnet = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2.SuspendLayout()
        Me.grpBackground.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkAutoMailServerSendOutgoing
        '
        Me.chkAutoMailServerSendOutgoing.AutoSize = True
        Me.chkAutoMailServerSendOutgoing.Location = New System.Drawing.Point(223, 25)
        Me.chkAutoMailServerSendOutgoing.Name = "chkAutoMailServerSendOutgoing"
        Me.chkAutoMailServerSendOutgoing.Size = New System.Drawing.Size(206, 17)
        Me.chkAutoMailServerSendOutgoing.TabIndex = 11
        Me.chkAutoMailServerSendOutgoing.Text = "Send messages in Outbox immediately"
        Me.chkAutoMailServerSendOutgoing.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(90, 135)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(95, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Port to connect to:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkAutoOpenSession)
        Me.GroupBox2.Controls.Add(Me.cmbAutoConnect)
        Me.GroupBox2.Location = New System.Drawing.Point(23, 212)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(442, 77)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Telnet Session AutoConnect Time"
        '
        'chkAutoOpenSession
        '
        Me.chkAutoOpenSession.AutoSize = True
        Me.chkAutoOpenSession.Location = New System.Drawing.Point(7, 50)
        Me.chkAutoOpenSession.Name = "chkAutoOpenSession"
        Me.chkAutoOpenSession.Size = New System.Drawing.Size(371, 17)
        Me.chkAutoOpenSession.TabIndex = 23
        Me.chkAutoOpenSession.Text = "If Auto Connect is enabled, open session when Tortatra Express is started"
        Me.chkAutoOpenSession.UseVisualStyleBackColor = True
        '
        'cmbAutoConnect
        '
        Me.cmbAutoConnect.FormattingEnabled = True
        Me.cmbAutoConnect.Items.AddRange(New Object() {"Disabled", "1 Minute", "5 Minutes", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "3 Hours", "4 Hours", "6 Hours", "12 Hours", "24 Hours"})
        Me.cmbAutoConnect.Location = New System.Drawing.Point(7, 21)
        Me.cmbAutoConnect.Name = "cmbAutoConnect"
        Me.cmbAutoConnect.Size = New System.Drawing.Size(121, 21)
        Me.cmbAutoConnect.TabIndex = 0
        '
        'grpBackground
        '
        Me.grpBackground.Controls.Add(Me.lblPollingTime)
        Me.grpBackground.Controls.Add(Me.chkAutoMailServerSendOutgoing)
        Me.grpBackground.Controls.Add(Me.cmbAutoMonitorTime)
        Me.grpBackground.Location = New System.Drawing.Point(23, 310)
        Me.grpBackground.Name = "grpBackground"
        Me.grpBackground.Size = New System.Drawing.Size(442, 59)
        Me.grpBackground.TabIndex = 19
        Me.grpBackground.TabStop = False
        Me.grpBackground.Text = "Automatic Background Monitoring"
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
        'cmbAutoMonitorTime
        '
        Me.cmbAutoMonitorTime.FormattingEnabled = True
        Me.cmbAutoMonitorTime.Items.AddRange(New Object() {"Disabled", "1 Minute", "5 Minutes", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "4 Hours", "6 Hours", "8 Hours", "12 Hours", "24 Hours"})
        Me.cmbAutoMonitorTime.Location = New System.Drawing.Point(75, 22)
        Me.cmbAutoMonitorTime.Name = "cmbAutoMonitorTime"
        Me.cmbAutoMonitorTime.Size = New System.Drawing.Size(121, 21)
        Me.cmbAutoMonitorTime.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(270, 136)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(84, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "(Default is 8772)"
        '
        'txtSOLRITRARelayHost
        '
        Me.txtSOLRITRARelayHost.Location = New System.Drawing.Point(188, 102)
        Me.txtSOLRITRARelayHost.Name = "txtSOLRITRARelayHost"
        Me.txtSOLRITRARelayHost.Size = New System.Drawing.Size(213, 20)
        Me.txtSOLRITRARelayHost.TabIndex = 1
        Me.txtSOLRITRARelayHost.Text = "127.0.0.1"
        Me.txtSOLRITRARelayHost.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(131, 394)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(99, 26)
        Me.btnUpdate.TabIndex = 15
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'lblSOLRITRARelay
        '
        Me.lblSOLRITRARelay.AutoSize = True
        Me.lblSOLRITRARelay.Location = New System.Drawing.Point(9, 103)
        Me.lblSOLRITRARelay.Name = "lblSOLRITRARelay"
        Me.lblSOLRITRARelay.Size = New System.Drawing.Size(176, 13)
        Me.lblSOLRITRARelay.TabIndex = 2
        Me.lblSOLRITRARelay.Text = "TCP/IP path to the SOLRITRA Relay site:"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(259, 393)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(99, 26)
        Me.btnClose.TabIndex = 16
        Me.btnClose.Text = "Cancel"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'txtSOLRITRARelayPort
        '
        Me.txtSOLRITRARelayPort.Location = New System.Drawing.Point(188, 132)
        Me.txtSOLRITRARelayPort.Name = "txtSOLRITRARelayPort"
        Me.txtSOLRITRARelayPort.Size = New System.Drawing.Size(77, 20)
        Me.txtSOLRITRARelayPort.TabIndex = 5
        '
        'lblTelnet
        '
        Me.lblTelnet.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTelnet.Location = New System.Drawing.Point(9, 16)
        Me.lblTelnet.Name = "lblTelnet"
        Me.lblTelnet.Size = New System.Drawing.Size(427, 66)
        Me.lblTelnet.TabIndex = 0
        Me.lblTelnet.Text = resources.GetString("lblTelnet.Text")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtSOLRITRARelayPort)
        Me.GroupBox1.Controls.Add(Me.lblTelnet)
        Me.GroupBox1.Controls.Add(Me.txtSOLRITRARelayHost)
        Me.GroupBox1.Controls.Add(Me.lblSOLRITRARelay)
        Me.GroupBox1.Location = New System.Drawing.Point(23, 13)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(442, 179)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Radio-only Telnet Connection"
        '
        'TelnetSetupRadioOnly
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(499, 444)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.grpBackground)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "TelnetSetupRadioOnly"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Radio-only Telnet Setup"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.grpBackground.ResumeLayout(False)
        Me.grpBackground.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkAutoMailServerSendOutgoing As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbAutoConnect As System.Windows.Forms.ComboBox
    Friend WithEvents grpBackground As System.Windows.Forms.GroupBox
    Friend WithEvents lblPollingTime As System.Windows.Forms.Label
    Friend WithEvents cmbAutoMonitorTime As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtSOLRITRARelayHost As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents lblSOLRITRARelay As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents txtSOLRITRARelayPort As System.Windows.Forms.TextBox
    Friend WithEvents lblTelnet As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkAutoOpenSession As System.Windows.Forms.CheckBox
End Class

' The designer part of the Radio form: it creates and places the controls that Radio.vb declares.
Partial Public Class Radio

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.grpRadioSettings = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbModel = New System.Windows.Forms.ComboBox()
        Me.lblIcomAddress = New System.Windows.Forms.Label()
        Me.txtIcomAddress = New System.Windows.Forms.TextBox()
        Me.rdoUSB = New System.Windows.Forms.RadioButton()
        Me.rdoUSBDigital = New System.Windows.Forms.RadioButton()
        Me.rdoFM = New System.Windows.Forms.RadioButton()
        Me.chkInternalTuner = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbAntenna = New System.Windows.Forms.ComboBox()
        Me.chkEnableALE = New System.Windows.Forms.CheckBox()
        Me.chkCodanLogin = New System.Windows.Forms.CheckBox()
        Me.txtCodanPassword = New System.Windows.Forms.TextBox()
        Me.lblCodanFilterWidth = New System.Windows.Forms.Label()
        Me.cmbCodanFilterWidth = New System.Windows.Forms.ComboBox()
        Me.chkLogRadioCommands = New System.Windows.Forms.CheckBox()
        Me.grpRadioControlPort = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbControlPort = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbControlBaud = New System.Windows.Forms.ComboBox()
        Me.chkControlDTR = New System.Windows.Forms.CheckBox()
        Me.chkControlRTS = New System.Windows.Forms.CheckBox()
        Me.chkTTL = New System.Windows.Forms.CheckBox()
        Me.grpPTTPort = New System.Windows.Forms.GroupBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cmbPTTPort = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbPTTBaud = New System.Windows.Forms.ComboBox()
        Me.chkPTTDTR = New System.Windows.Forms.CheckBox()
        Me.chkPTTRTS = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkInternalSoundcard = New System.Windows.Forms.CheckBox()
        Me.grpAutomaticFilterWidth = New System.Windows.Forms.GroupBox()
        Me.chkAutoRadioFilterWidth = New System.Windows.Forms.CheckBox()
        Me.lblAutoRadioFilterWidth = New System.Windows.Forms.Label()
        Me.txtAutoRadioFilterExtraWidth = New System.Windows.Forms.TextBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.grpRadioSettings.SuspendLayout()
        Me.grpRadioControlPort.SuspendLayout()
        Me.grpPTTPort.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpAutomaticFilterWidth.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpRadioSettings
        '
        Me.grpRadioSettings.Location = New System.Drawing.Point(12, 12)
        Me.grpRadioSettings.Name = "grpRadioSettings"
        Me.grpRadioSettings.Size = New System.Drawing.Size(430, 210)
        Me.grpRadioSettings.Text = "Radio Settings"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 18)
        Me.Label2.Text = "Radio model:"
        '
        'cmbModel
        '
        Me.cmbModel.FormattingEnabled = True
        Me.cmbModel.Location = New System.Drawing.Point(95, 21)
        Me.cmbModel.Name = "cmbModel"
        Me.cmbModel.Size = New System.Drawing.Size(200, 21)
        '
        'lblIcomAddress
        '
        Me.lblIcomAddress.Location = New System.Drawing.Point(305, 24)
        Me.lblIcomAddress.Name = "lblIcomAddress"
        Me.lblIcomAddress.Size = New System.Drawing.Size(60, 18)
        Me.lblIcomAddress.Text = "CI-V addr:"
        '
        'txtIcomAddress
        '
        Me.txtIcomAddress.Location = New System.Drawing.Point(370, 21)
        Me.txtIcomAddress.Name = "txtIcomAddress"
        Me.txtIcomAddress.Size = New System.Drawing.Size(45, 20)
        '
        'rdoUSB
        '
        Me.rdoUSB.Location = New System.Drawing.Point(10, 52)
        Me.rdoUSB.Name = "rdoUSB"
        Me.rdoUSB.Size = New System.Drawing.Size(60, 20)
        Me.rdoUSB.Text = "USB"
        Me.rdoUSB.UseVisualStyleBackColor = True
        '
        'rdoUSBDigital
        '
        Me.rdoUSBDigital.Location = New System.Drawing.Point(75, 52)
        Me.rdoUSBDigital.Name = "rdoUSBDigital"
        Me.rdoUSBDigital.Size = New System.Drawing.Size(110, 20)
        Me.rdoUSBDigital.Text = "USB Digital"
        Me.rdoUSBDigital.UseVisualStyleBackColor = True
        '
        'rdoFM
        '
        Me.rdoFM.Location = New System.Drawing.Point(190, 52)
        Me.rdoFM.Name = "rdoFM"
        Me.rdoFM.Size = New System.Drawing.Size(50, 20)
        Me.rdoFM.Text = "FM"
        Me.rdoFM.UseVisualStyleBackColor = True
        '
        'chkInternalTuner
        '
        Me.chkInternalTuner.Location = New System.Drawing.Point(250, 52)
        Me.chkInternalTuner.Name = "chkInternalTuner"
        Me.chkInternalTuner.Size = New System.Drawing.Size(160, 20)
        Me.chkInternalTuner.Text = "Use internal tuner"
        Me.chkInternalTuner.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(10, 84)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 18)
        Me.Label5.Text = "Antenna:"
        '
        'cmbAntenna
        '
        Me.cmbAntenna.FormattingEnabled = True
        Me.cmbAntenna.Items.AddRange(New Object() {"Default", "Internal 1", "Internal 2"})
        Me.cmbAntenna.Location = New System.Drawing.Point(95, 81)
        Me.cmbAntenna.Name = "cmbAntenna"
        Me.cmbAntenna.Size = New System.Drawing.Size(120, 21)
        '
        'chkEnableALE
        '
        Me.chkEnableALE.Location = New System.Drawing.Point(250, 82)
        Me.chkEnableALE.Name = "chkEnableALE"
        Me.chkEnableALE.Size = New System.Drawing.Size(160, 20)
        Me.chkEnableALE.Text = "Enable ALE scanning"
        Me.chkEnableALE.UseVisualStyleBackColor = True
        '
        'chkCodanLogin
        '
        Me.chkCodanLogin.Location = New System.Drawing.Point(10, 114)
        Me.chkCodanLogin.Name = "chkCodanLogin"
        Me.chkCodanLogin.Size = New System.Drawing.Size(110, 20)
        Me.chkCodanLogin.Text = "Codan login"
        Me.chkCodanLogin.UseVisualStyleBackColor = True
        '
        'txtCodanPassword
        '
        Me.txtCodanPassword.UseSystemPasswordChar = True
        Me.txtCodanPassword.Location = New System.Drawing.Point(125, 112)
        Me.txtCodanPassword.Name = "txtCodanPassword"
        Me.txtCodanPassword.Size = New System.Drawing.Size(120, 20)
        '
        'lblCodanFilterWidth
        '
        Me.lblCodanFilterWidth.Location = New System.Drawing.Point(10, 144)
        Me.lblCodanFilterWidth.Name = "lblCodanFilterWidth"
        Me.lblCodanFilterWidth.Size = New System.Drawing.Size(110, 18)
        Me.lblCodanFilterWidth.Text = "Codan filter width:"
        '
        'cmbCodanFilterWidth
        '
        Me.cmbCodanFilterWidth.FormattingEnabled = True
        Me.cmbCodanFilterWidth.Items.AddRange(New Object() {"2.4 kHz", "2.8 kHz", "3.0 kHz"})
        Me.cmbCodanFilterWidth.Location = New System.Drawing.Point(125, 141)
        Me.cmbCodanFilterWidth.Name = "cmbCodanFilterWidth"
        Me.cmbCodanFilterWidth.Size = New System.Drawing.Size(120, 21)
        '
        'chkLogRadioCommands
        '
        Me.chkLogRadioCommands.Location = New System.Drawing.Point(10, 176)
        Me.chkLogRadioCommands.Name = "chkLogRadioCommands"
        Me.chkLogRadioCommands.Size = New System.Drawing.Size(200, 20)
        Me.chkLogRadioCommands.Text = "Log radio commands"
        Me.chkLogRadioCommands.UseVisualStyleBackColor = True
        '
        'grpRadioControlPort
        '
        Me.grpRadioControlPort.Location = New System.Drawing.Point(12, 228)
        Me.grpRadioControlPort.Name = "grpRadioControlPort"
        Me.grpRadioControlPort.Size = New System.Drawing.Size(210, 130)
        Me.grpRadioControlPort.Text = "Radio Control Port"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(10, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(60, 18)
        Me.Label6.Text = "Port:"
        '
        'cmbControlPort
        '
        Me.cmbControlPort.FormattingEnabled = True
        Me.cmbControlPort.Location = New System.Drawing.Point(75, 21)
        Me.cmbControlPort.Name = "cmbControlPort"
        Me.cmbControlPort.Size = New System.Drawing.Size(120, 21)
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(10, 54)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(60, 18)
        Me.Label7.Text = "Baud:"
        '
        'cmbControlBaud
        '
        Me.cmbControlBaud.FormattingEnabled = True
        Me.cmbControlBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.cmbControlBaud.Location = New System.Drawing.Point(75, 51)
        Me.cmbControlBaud.Name = "cmbControlBaud"
        Me.cmbControlBaud.Size = New System.Drawing.Size(120, 21)
        '
        'chkControlDTR
        '
        Me.chkControlDTR.Location = New System.Drawing.Point(10, 80)
        Me.chkControlDTR.Name = "chkControlDTR"
        Me.chkControlDTR.Size = New System.Drawing.Size(60, 20)
        Me.chkControlDTR.Text = "DTR"
        Me.chkControlDTR.UseVisualStyleBackColor = True
        '
        'chkControlRTS
        '
        Me.chkControlRTS.Location = New System.Drawing.Point(75, 80)
        Me.chkControlRTS.Name = "chkControlRTS"
        Me.chkControlRTS.Size = New System.Drawing.Size(60, 20)
        Me.chkControlRTS.Text = "RTS"
        Me.chkControlRTS.UseVisualStyleBackColor = True
        '
        'chkTTL
        '
        Me.chkTTL.Location = New System.Drawing.Point(140, 80)
        Me.chkTTL.Name = "chkTTL"
        Me.chkTTL.Size = New System.Drawing.Size(60, 20)
        Me.chkTTL.Text = "TTL"
        Me.chkTTL.UseVisualStyleBackColor = True
        '
        'grpPTTPort
        '
        Me.grpPTTPort.Location = New System.Drawing.Point(232, 228)
        Me.grpPTTPort.Name = "grpPTTPort"
        Me.grpPTTPort.Size = New System.Drawing.Size(210, 130)
        Me.grpPTTPort.Text = "PTT Port"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(10, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(60, 18)
        Me.Label11.Text = "Port:"
        '
        'cmbPTTPort
        '
        Me.cmbPTTPort.FormattingEnabled = True
        Me.cmbPTTPort.Location = New System.Drawing.Point(75, 21)
        Me.cmbPTTPort.Name = "cmbPTTPort"
        Me.cmbPTTPort.Size = New System.Drawing.Size(120, 21)
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(10, 54)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(60, 18)
        Me.Label10.Text = "Baud:"
        '
        'cmbPTTBaud
        '
        Me.cmbPTTBaud.FormattingEnabled = True
        Me.cmbPTTBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.cmbPTTBaud.Location = New System.Drawing.Point(75, 51)
        Me.cmbPTTBaud.Name = "cmbPTTBaud"
        Me.cmbPTTBaud.Size = New System.Drawing.Size(120, 21)
        '
        'chkPTTDTR
        '
        Me.chkPTTDTR.Location = New System.Drawing.Point(10, 80)
        Me.chkPTTDTR.Name = "chkPTTDTR"
        Me.chkPTTDTR.Size = New System.Drawing.Size(60, 20)
        Me.chkPTTDTR.Text = "DTR"
        Me.chkPTTDTR.UseVisualStyleBackColor = True
        '
        'chkPTTRTS
        '
        Me.chkPTTRTS.Location = New System.Drawing.Point(75, 80)
        Me.chkPTTRTS.Name = "chkPTTRTS"
        Me.chkPTTRTS.Size = New System.Drawing.Size(60, 20)
        Me.chkPTTRTS.Text = "RTS"
        Me.chkPTTRTS.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(12, 364)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(210, 60)
        Me.GroupBox1.Text = "Sound card"
        '
        'chkInternalSoundcard
        '
        Me.chkInternalSoundcard.Location = New System.Drawing.Point(10, 24)
        Me.chkInternalSoundcard.Name = "chkInternalSoundcard"
        Me.chkInternalSoundcard.Size = New System.Drawing.Size(190, 20)
        Me.chkInternalSoundcard.Text = "Use radio's internal sound card"
        Me.chkInternalSoundcard.UseVisualStyleBackColor = True
        '
        'grpAutomaticFilterWidth
        '
        Me.grpAutomaticFilterWidth.Location = New System.Drawing.Point(232, 364)
        Me.grpAutomaticFilterWidth.Name = "grpAutomaticFilterWidth"
        Me.grpAutomaticFilterWidth.Size = New System.Drawing.Size(210, 80)
        Me.grpAutomaticFilterWidth.Text = "Automatic Filter Width"
        '
        'chkAutoRadioFilterWidth
        '
        Me.chkAutoRadioFilterWidth.Location = New System.Drawing.Point(10, 22)
        Me.chkAutoRadioFilterWidth.Name = "chkAutoRadioFilterWidth"
        Me.chkAutoRadioFilterWidth.Size = New System.Drawing.Size(190, 20)
        Me.chkAutoRadioFilterWidth.Text = "Set radio filter width"
        Me.chkAutoRadioFilterWidth.UseVisualStyleBackColor = True
        '
        'lblAutoRadioFilterWidth
        '
        Me.lblAutoRadioFilterWidth.Location = New System.Drawing.Point(10, 50)
        Me.lblAutoRadioFilterWidth.Name = "lblAutoRadioFilterWidth"
        Me.lblAutoRadioFilterWidth.Size = New System.Drawing.Size(120, 18)
        Me.lblAutoRadioFilterWidth.Text = "Extra width (Hz):"
        '
        'txtAutoRadioFilterExtraWidth
        '
        Me.txtAutoRadioFilterExtraWidth.Location = New System.Drawing.Point(135, 48)
        Me.txtAutoRadioFilterExtraWidth.Name = "txtAutoRadioFilterExtraWidth"
        Me.txtAutoRadioFilterExtraWidth.Size = New System.Drawing.Size(60, 20)
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(100, 455)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(110, 28)
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(240, 455)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(110, 28)
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        Me.grpRadioSettings.Controls.Add(Me.Label2)
        Me.grpRadioSettings.Controls.Add(Me.cmbModel)
        Me.grpRadioSettings.Controls.Add(Me.lblIcomAddress)
        Me.grpRadioSettings.Controls.Add(Me.txtIcomAddress)
        Me.grpRadioSettings.Controls.Add(Me.rdoUSB)
        Me.grpRadioSettings.Controls.Add(Me.rdoUSBDigital)
        Me.grpRadioSettings.Controls.Add(Me.rdoFM)
        Me.grpRadioSettings.Controls.Add(Me.chkInternalTuner)
        Me.grpRadioSettings.Controls.Add(Me.Label5)
        Me.grpRadioSettings.Controls.Add(Me.cmbAntenna)
        Me.grpRadioSettings.Controls.Add(Me.chkEnableALE)
        Me.grpRadioSettings.Controls.Add(Me.chkCodanLogin)
        Me.grpRadioSettings.Controls.Add(Me.txtCodanPassword)
        Me.grpRadioSettings.Controls.Add(Me.lblCodanFilterWidth)
        Me.grpRadioSettings.Controls.Add(Me.cmbCodanFilterWidth)
        Me.grpRadioSettings.Controls.Add(Me.chkLogRadioCommands)
        '
        Me.grpRadioControlPort.Controls.Add(Me.Label6)
        Me.grpRadioControlPort.Controls.Add(Me.cmbControlPort)
        Me.grpRadioControlPort.Controls.Add(Me.Label7)
        Me.grpRadioControlPort.Controls.Add(Me.cmbControlBaud)
        Me.grpRadioControlPort.Controls.Add(Me.chkControlDTR)
        Me.grpRadioControlPort.Controls.Add(Me.chkControlRTS)
        Me.grpRadioControlPort.Controls.Add(Me.chkTTL)
        '
        Me.grpPTTPort.Controls.Add(Me.Label11)
        Me.grpPTTPort.Controls.Add(Me.cmbPTTPort)
        Me.grpPTTPort.Controls.Add(Me.Label10)
        Me.grpPTTPort.Controls.Add(Me.cmbPTTBaud)
        Me.grpPTTPort.Controls.Add(Me.chkPTTDTR)
        Me.grpPTTPort.Controls.Add(Me.chkPTTRTS)
        '
        Me.GroupBox1.Controls.Add(Me.chkInternalSoundcard)
        '
        Me.grpAutomaticFilterWidth.Controls.Add(Me.chkAutoRadioFilterWidth)
        Me.grpAutomaticFilterWidth.Controls.Add(Me.lblAutoRadioFilterWidth)
        Me.grpAutomaticFilterWidth.Controls.Add(Me.txtAutoRadioFilterExtraWidth)
        '
        'Radio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(454, 495)
        Me.Controls.Add(Me.grpRadioSettings)
        Me.Controls.Add(Me.grpRadioControlPort)
        Me.Controls.Add(Me.grpPTTPort)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpAutomaticFilterWidth)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Radio"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Radio Setup"
        Me.grpRadioSettings.ResumeLayout(False)
        Me.grpRadioSettings.PerformLayout()
        Me.grpRadioControlPort.ResumeLayout(False)
        Me.grpRadioControlPort.PerformLayout()
        Me.grpPTTPort.ResumeLayout(False)
        Me.grpPTTPort.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpAutomaticFilterWidth.ResumeLayout(False)
        Me.grpAutomaticFilterWidth.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class

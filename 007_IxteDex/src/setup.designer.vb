<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Setup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpSerialPort = New System.Windows.Forms.GroupBox()
        Me.chkDTREnable = New System.Windows.Forms.CheckBox()
        Me.chkRTSEnable = New System.Windows.Forms.CheckBox()
        Me.cmbBaudRate = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtWriteTimeout = New System.Windows.Forms.TextBox()
        Me.cmbParity = New System.Windows.Forms.ComboBox()
        Me.cmbStopBits = New System.Windows.Forms.ComboBox()
        Me.cmbDataBits = New System.Windows.Forms.ComboBox()
        Me.cmbPort = New System.Windows.Forms.ComboBox()
        Me.cmbHandshake = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.grpTCP = New System.Windows.Forms.GroupBox()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkWordWrap = New System.Windows.Forms.CheckBox()
        Me.rdoSendCharacter = New System.Windows.Forms.RadioButton()
        Me.rdoSendWord = New System.Windows.Forms.RadioButton()
        Me.rdoSendLine = New System.Windows.Forms.RadioButton()
        Me.chkLocalEcho = New System.Windows.Forms.CheckBox()
        Me.rdoUseTCP = New System.Windows.Forms.RadioButton()
        Me.rdoUseSerialPort = New System.Windows.Forms.RadioButton()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpSerialPort.SuspendLayout()
        Me.grpTCP.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpSerialPort
        '
        Me.grpSerialPort.Controls.Add(Me.chkDTREnable)
        Me.grpSerialPort.Controls.Add(Me.chkRTSEnable)
        Me.grpSerialPort.Controls.Add(Me.cmbBaudRate)
        Me.grpSerialPort.Controls.Add(Me.Label7)
        Me.grpSerialPort.Controls.Add(Me.txtWriteTimeout)
        Me.grpSerialPort.Controls.Add(Me.cmbParity)
        Me.grpSerialPort.Controls.Add(Me.cmbStopBits)
        Me.grpSerialPort.Controls.Add(Me.cmbDataBits)
        Me.grpSerialPort.Controls.Add(Me.cmbPort)
        Me.grpSerialPort.Controls.Add(Me.cmbHandshake)
        Me.grpSerialPort.Controls.Add(Me.Label6)
        Me.grpSerialPort.Controls.Add(Me.Label5)
        Me.grpSerialPort.Controls.Add(Me.Label4)
        Me.grpSerialPort.Controls.Add(Me.Label3)
        Me.grpSerialPort.Controls.Add(Me.Label2)
        Me.grpSerialPort.Controls.Add(Me.Label1)
        Me.grpSerialPort.Location = New System.Drawing.Point(16, 137)
        Me.grpSerialPort.Name = "grpSerialPort"
        Me.grpSerialPort.Size = New System.Drawing.Size(333, 272)
        Me.grpSerialPort.TabIndex = 22
        Me.grpSerialPort.TabStop = False
        Me.grpSerialPort.Text = "Serial Port"
        '
        'chkDTREnable
        '
        Me.chkDTREnable.AutoSize = True
        Me.chkDTREnable.Checked = True
        Me.chkDTREnable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDTREnable.Location = New System.Drawing.Point(220, 51)
        Me.chkDTREnable.Name = "chkDTREnable"
        Me.chkDTREnable.Size = New System.Drawing.Size(85, 17)
        Me.chkDTREnable.TabIndex = 33
        Me.chkDTREnable.Text = "DTR Enable"
        Me.chkDTREnable.UseVisualStyleBackColor = True
        '
        'chkRTSEnable
        '
        Me.chkRTSEnable.AutoSize = True
        Me.chkRTSEnable.Checked = True
        Me.chkRTSEnable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRTSEnable.Location = New System.Drawing.Point(220, 28)
        Me.chkRTSEnable.Name = "chkRTSEnable"
        Me.chkRTSEnable.Size = New System.Drawing.Size(84, 17)
        Me.chkRTSEnable.TabIndex = 32
        Me.chkRTSEnable.Text = "RTS Enable"
        Me.chkRTSEnable.UseVisualStyleBackColor = True
        '
        'cmbBaudRate
        '
        Me.cmbBaudRate.FormattingEnabled = True
        Me.cmbBaudRate.Location = New System.Drawing.Point(110, 63)
        Me.cmbBaudRate.Name = "cmbBaudRate"
        Me.cmbBaudRate.Size = New System.Drawing.Size(94, 21)
        Me.cmbBaudRate.TabIndex = 31
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(43, 63)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(61, 13)
        Me.Label7.TabIndex = 30
        Me.Label7.Text = "Baud Rate:"
        '
        'txtWriteTimeout
        '
        Me.txtWriteTimeout.Location = New System.Drawing.Point(110, 233)
        Me.txtWriteTimeout.Name = "txtWriteTimeout"
        Me.txtWriteTimeout.Size = New System.Drawing.Size(63, 20)
        Me.txtWriteTimeout.TabIndex = 29
        '
        'cmbParity
        '
        Me.cmbParity.FormattingEnabled = True
        Me.cmbParity.Location = New System.Drawing.Point(110, 165)
        Me.cmbParity.Name = "cmbParity"
        Me.cmbParity.Size = New System.Drawing.Size(94, 21)
        Me.cmbParity.TabIndex = 28
        '
        'cmbStopBits
        '
        Me.cmbStopBits.FormattingEnabled = True
        Me.cmbStopBits.Location = New System.Drawing.Point(110, 131)
        Me.cmbStopBits.Name = "cmbStopBits"
        Me.cmbStopBits.Size = New System.Drawing.Size(94, 21)
        Me.cmbStopBits.TabIndex = 27
        '
        'cmbDataBits
        '
        Me.cmbDataBits.FormattingEnabled = True
        Me.cmbDataBits.Location = New System.Drawing.Point(110, 97)
        Me.cmbDataBits.Name = "cmbDataBits"
        Me.cmbDataBits.Size = New System.Drawing.Size(94, 21)
        Me.cmbDataBits.TabIndex = 26
        '
        'cmbPort
        '
        Me.cmbPort.FormattingEnabled = True
        Me.cmbPort.Location = New System.Drawing.Point(110, 29)
        Me.cmbPort.Name = "cmbPort"
        Me.cmbPort.Size = New System.Drawing.Size(94, 21)
        Me.cmbPort.TabIndex = 25
        '
        'cmbHandshake
        '
        Me.cmbHandshake.FormattingEnabled = True
        Me.cmbHandshake.Location = New System.Drawing.Point(110, 199)
        Me.cmbHandshake.Name = "cmbHandshake"
        Me.cmbHandshake.Size = New System.Drawing.Size(94, 21)
        Me.cmbHandshake.TabIndex = 24
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(28, 235)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 13)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "Write Timeout:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(38, 202)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 13)
        Me.Label5.TabIndex = 22
        Me.Label5.Text = "Handshake:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(67, 168)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(36, 13)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "Parity:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(51, 134)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "Stop Bits:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(51, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Data Bits:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(74, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Port:"
        '
        'grpTCP
        '
        Me.grpTCP.Controls.Add(Me.txtURL)
        Me.grpTCP.Controls.Add(Me.Label9)
        Me.grpTCP.Controls.Add(Me.Label8)
        Me.grpTCP.Location = New System.Drawing.Point(16, 35)
        Me.grpTCP.Name = "grpTCP"
        Me.grpTCP.Size = New System.Drawing.Size(333, 96)
        Me.grpTCP.TabIndex = 23
        Me.grpTCP.TabStop = False
        Me.grpTCP.Text = "TCP/IP Port"
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(66, 62)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(235, 20)
        Me.txtURL.TabIndex = 29
        Me.txtURL.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(33, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(266, 30)
        Me.Label9.TabIndex = 28
        Me.Label9.Text = "Enter and IP address and port number using the format 123.123.123.123:1234 or abc" & _
            "d.fgh.com:1234"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(31, 65)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 13)
        Me.Label8.TabIndex = 26
        Me.Label8.Text = "Port:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkWordWrap)
        Me.GroupBox3.Controls.Add(Me.rdoSendCharacter)
        Me.GroupBox3.Controls.Add(Me.rdoSendWord)
        Me.GroupBox3.Controls.Add(Me.rdoSendLine)
        Me.GroupBox3.Controls.Add(Me.chkLocalEcho)
        Me.GroupBox3.Location = New System.Drawing.Point(368, 38)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(139, 183)
        Me.GroupBox3.TabIndex = 24
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Options"
        '
        'chkWordWrap
        '
        Me.chkWordWrap.AutoSize = True
        Me.chkWordWrap.Checked = True
        Me.chkWordWrap.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWordWrap.Location = New System.Drawing.Point(21, 52)
        Me.chkWordWrap.Name = "chkWordWrap"
        Me.chkWordWrap.Size = New System.Drawing.Size(81, 17)
        Me.chkWordWrap.TabIndex = 26
        Me.chkWordWrap.Text = "Word Wrap"
        Me.chkWordWrap.UseVisualStyleBackColor = True
        '
        'rdoSendCharacter
        '
        Me.rdoSendCharacter.AutoSize = True
        Me.rdoSendCharacter.Location = New System.Drawing.Point(21, 140)
        Me.rdoSendCharacter.Name = "rdoSendCharacter"
        Me.rdoSendCharacter.Size = New System.Drawing.Size(99, 17)
        Me.rdoSendCharacter.TabIndex = 25
        Me.rdoSendCharacter.TabStop = True
        Me.rdoSendCharacter.Text = "Send Character"
        Me.rdoSendCharacter.UseVisualStyleBackColor = True
        '
        'rdoSendWord
        '
        Me.rdoSendWord.AutoSize = True
        Me.rdoSendWord.Location = New System.Drawing.Point(21, 117)
        Me.rdoSendWord.Name = "rdoSendWord"
        Me.rdoSendWord.Size = New System.Drawing.Size(79, 17)
        Me.rdoSendWord.TabIndex = 24
        Me.rdoSendWord.TabStop = True
        Me.rdoSendWord.Text = "Send Word"
        Me.rdoSendWord.UseVisualStyleBackColor = True
        '
        'rdoSendLine
        '
        Me.rdoSendLine.AutoSize = True
        Me.rdoSendLine.Checked = True
        Me.rdoSendLine.Location = New System.Drawing.Point(21, 94)
        Me.rdoSendLine.Name = "rdoSendLine"
        Me.rdoSendLine.Size = New System.Drawing.Size(73, 17)
        Me.rdoSendLine.TabIndex = 23
        Me.rdoSendLine.TabStop = True
        Me.rdoSendLine.Text = "Send Line"
        Me.rdoSendLine.UseVisualStyleBackColor = True
        '
        'chkLocalEcho
        '
        Me.chkLocalEcho.AutoSize = True
        Me.chkLocalEcho.Location = New System.Drawing.Point(21, 29)
        Me.chkLocalEcho.Name = "chkLocalEcho"
        Me.chkLocalEcho.Size = New System.Drawing.Size(80, 17)
        Me.chkLocalEcho.TabIndex = 22
        Me.chkLocalEcho.Text = "Local Echo"
        Me.chkLocalEcho.UseVisualStyleBackColor = True
        '
        'rdoUseTCP
        '
        Me.rdoUseTCP.AutoSize = True
        Me.rdoUseTCP.Location = New System.Drawing.Point(76, 12)
        Me.rdoUseTCP.Name = "rdoUseTCP"
        Me.rdoUseTCP.Size = New System.Drawing.Size(83, 17)
        Me.rdoUseTCP.TabIndex = 25
        Me.rdoUseTCP.TabStop = True
        Me.rdoUseTCP.Text = "Use TCP/IP"
        Me.rdoUseTCP.UseVisualStyleBackColor = True
        '
        'rdoUseSerialPort
        '
        Me.rdoUseSerialPort.AutoSize = True
        Me.rdoUseSerialPort.Location = New System.Drawing.Point(194, 12)
        Me.rdoUseSerialPort.Name = "rdoUseSerialPort"
        Me.rdoUseSerialPort.Size = New System.Drawing.Size(134, 17)
        Me.rdoUseSerialPort.TabIndex = 26
        Me.rdoUseSerialPort.TabStop = True
        Me.rdoUseSerialPort.Text = "Use RS-232 Serial Port"
        Me.rdoUseSerialPort.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(368, 320)
        Me.btnUpdate.Name = "btnUpdat"
        Me.btnUpdate.Size = New System.Drawing.Size(139, 32)
        Me.btnUpdate.TabIndex = 27
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(368, 363)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(139, 32)
        Me.btnCancel.TabIndex = 28
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Setup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(523, 425)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.rdoUseSerialPort)
        Me.Controls.Add(Me.rdoUseTCP)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.grpTCP)
        Me.Controls.Add(Me.grpSerialPort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Setup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Serial Port Client Properties"
        Me.grpSerialPort.ResumeLayout(False)
        Me.grpSerialPort.PerformLayout()
        Me.grpTCP.ResumeLayout(False)
        Me.grpTCP.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpSerialPort As System.Windows.Forms.GroupBox
    Friend WithEvents chkDTREnable As System.Windows.Forms.CheckBox
    Friend WithEvents chkRTSEnable As System.Windows.Forms.CheckBox
    Friend WithEvents cmbBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtWriteTimeout As System.Windows.Forms.TextBox
    Friend WithEvents cmbParity As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStopBits As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDataBits As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPort As System.Windows.Forms.ComboBox
    Friend WithEvents cmbHandshake As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents grpTCP As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkWordWrap As System.Windows.Forms.CheckBox
    Friend WithEvents rdoSendCharacter As System.Windows.Forms.RadioButton
    Friend WithEvents rdoSendWord As System.Windows.Forms.RadioButton
    Friend WithEvents rdoSendLine As System.Windows.Forms.RadioButton
    Friend WithEvents chkLocalEcho As System.Windows.Forms.CheckBox
    Friend WithEvents rdoUseTCP As System.Windows.Forms.RadioButton
    Friend WithEvents rdoUseSerialPort As System.Windows.Forms.RadioButton
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PactorSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PactorSetup))
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbTNCType = New System.Windows.Forms.ComboBox()
        Me.cmbTNCSerialPort = New System.Windows.Forms.ComboBox()
        Me.lblSerialPort = New System.Windows.Forms.Label()
        Me.cmbTNCSerialBaud = New System.Windows.Forms.ComboBox()
        Me.lblSerialBaud = New System.Windows.Forms.Label()
        Me.numPSKLevel = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.numFSKLevel = New System.Windows.Forms.NumericUpDown()
        Me.chkFECId = New System.Windows.Forms.CheckBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.cmbMaxPactor = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.numPactorTxDelay = New System.Windows.Forms.NumericUpDown()
        Me.chkPactorBusy = New System.Windows.Forms.CheckBox()
        Me.lblPactorBusyNote = New System.Windows.Forms.Label()
        Me.chkPactorLongpath = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.numPactorCsDelay = New System.Windows.Forms.NumericUpDown()
        Me.chkPactorAES = New System.Windows.Forms.CheckBox()
        Me.btnSetAESkey = New System.Windows.Forms.Button()
        Me.txtIPaddress = New System.Windows.Forms.TextBox()
        Me.lblIPaddress = New System.Windows.Forms.Label()
        Me.txtIPport = New System.Windows.Forms.TextBox()
        Me.lblIPport = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.numPactorCallTries = New System.Windows.Forms.NumericUpDown()
        CType(Me.numPSKLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numFSKLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPactorTxDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPactorCsDelay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPactorCallTries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(166, 389)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(97, 29)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Cancel"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(103, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 312
        Me.Label1.Text = "TNC Type:"
        '
        'cmbTNCType
        '
        Me.cmbTNCType.FormattingEnabled = True
        Me.cmbTNCType.Items.AddRange(New Object() {"PTC-II", "PTC-IIe", "PTC-IIex", "PTC-IIpro", "PTC-IIusb", "PTC-III", "PTC-DR7400", "PTC-DR7800", "PTC-DR9400"})
        Me.cmbTNCType.Location = New System.Drawing.Point(165, 26)
        Me.cmbTNCType.Name = "cmbTNCType"
        Me.cmbTNCType.Size = New System.Drawing.Size(87, 21)
        Me.cmbTNCType.TabIndex = 1
        '
        'cmbTNCSerialPort
        '
        Me.cmbTNCSerialPort.FormattingEnabled = True
        Me.cmbTNCSerialPort.Location = New System.Drawing.Point(165, 53)
        Me.cmbTNCSerialPort.Name = "cmbTNCSerialPort"
        Me.cmbTNCSerialPort.Size = New System.Drawing.Size(87, 21)
        Me.cmbTNCSerialPort.TabIndex = 2
        '
        'lblSerialPort
        '
        Me.lblSerialPort.AutoSize = True
        Me.lblSerialPort.Location = New System.Drawing.Point(79, 56)
        Me.lblSerialPort.Name = "lblSerialPort"
        Me.lblSerialPort.Size = New System.Drawing.Size(83, 13)
        Me.lblSerialPort.TabIndex = 314
        Me.lblSerialPort.Text = "TNC Serial Port:"
        '
        'cmbTNCSerialBaud
        '
        Me.cmbTNCSerialBaud.FormattingEnabled = True
        Me.cmbTNCSerialBaud.Items.AddRange(New Object() {"9600", "19200", "38400", "57600", "115200"})
        Me.cmbTNCSerialBaud.Location = New System.Drawing.Point(165, 80)
        Me.cmbTNCSerialBaud.Name = "cmbTNCSerialBaud"
        Me.cmbTNCSerialBaud.Size = New System.Drawing.Size(87, 21)
        Me.cmbTNCSerialBaud.TabIndex = 3
        Me.cmbTNCSerialBaud.Text = "57600"
        '
        'lblSerialBaud
        '
        Me.lblSerialBaud.AutoSize = True
        Me.lblSerialBaud.Location = New System.Drawing.Point(25, 83)
        Me.lblSerialBaud.Name = "lblSerialBaud"
        Me.lblSerialBaud.Size = New System.Drawing.Size(137, 13)
        Me.lblSerialBaud.TabIndex = 316
        Me.lblSerialBaud.Text = "TNC Serial Port Baud Rate:"
        '
        'numPSKLevel
        '
        Me.numPSKLevel.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numPSKLevel.Location = New System.Drawing.Point(404, 25)
        Me.numPSKLevel.Maximum = New Decimal(New Integer() {9000, 0, 0, 0})
        Me.numPSKLevel.Name = "numPSKLevel"
        Me.numPSKLevel.Size = New System.Drawing.Size(87, 20)
        Me.numPSKLevel.TabIndex = 4
        Me.numPSKLevel.Value = New Decimal(New Integer() {150, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(342, 28)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 13)
        Me.Label4.TabIndex = 319
        Me.Label4.Text = "PSK Level:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(342, 54)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 13)
        Me.Label5.TabIndex = 321
        Me.Label5.Text = "FSK Level:"
        '
        'numFSKLevel
        '
        Me.numFSKLevel.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numFSKLevel.Location = New System.Drawing.Point(404, 51)
        Me.numFSKLevel.Maximum = New Decimal(New Integer() {9000, 0, 0, 0})
        Me.numFSKLevel.Name = "numFSKLevel"
        Me.numFSKLevel.Size = New System.Drawing.Size(87, 20)
        Me.numFSKLevel.TabIndex = 5
        Me.numFSKLevel.Value = New Decimal(New Integer() {150, 0, 0, 0})
        '
        'chkFECId
        '
        Me.chkFECId.AutoSize = True
        Me.chkFECId.Location = New System.Drawing.Point(40, 203)
        Me.chkFECId.Name = "chkFECId"
        Me.chkFECId.Size = New System.Drawing.Size(137, 17)
        Me.chkFECId.TabIndex = 0
        Me.chkFECId.Text = "Send FEC Identification"
        Me.chkFECId.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(53, 389)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(97, 29)
        Me.btnUpdate.TabIndex = 6
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'cmbMaxPactor
        '
        Me.cmbMaxPactor.FormattingEnabled = True
        Me.cmbMaxPactor.Items.AddRange(New Object() {"2", "3"})
        Me.cmbMaxPactor.Location = New System.Drawing.Point(165, 162)
        Me.cmbMaxPactor.Name = "cmbMaxPactor"
        Me.cmbMaxPactor.Size = New System.Drawing.Size(87, 21)
        Me.cmbMaxPactor.TabIndex = 322
        Me.cmbMaxPactor.Text = "3"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(69, 165)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(93, 13)
        Me.Label6.TabIndex = 323
        Me.Label6.Text = "Max Pactor Level:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(282, 80)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(119, 13)
        Me.Label7.TabIndex = 324
        Me.Label7.Text = "TX Delay (milliseconds):"
        '
        'numPactorTxDelay
        '
        Me.numPactorTxDelay.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.numPactorTxDelay.Location = New System.Drawing.Point(404, 78)
        Me.numPactorTxDelay.Maximum = New Decimal(New Integer() {80, 0, 0, 0})
        Me.numPactorTxDelay.Name = "numPactorTxDelay"
        Me.numPactorTxDelay.Size = New System.Drawing.Size(87, 20)
        Me.numPactorTxDelay.TabIndex = 325
        Me.numPactorTxDelay.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'chkPactorBusy
        '
        Me.chkPactorBusy.AutoSize = True
        Me.chkPactorBusy.Location = New System.Drawing.Point(40, 337)
        Me.chkPactorBusy.Name = "chkPactorBusy"
        Me.chkPactorBusy.Size = New System.Drawing.Size(233, 17)
        Me.chkPactorBusy.TabIndex = 326
        Me.chkPactorBusy.Text = "Emphasize Pactor signals for busy detection"
        Me.chkPactorBusy.UseVisualStyleBackColor = True
        '
        'lblPactorBusyNote
        '
        Me.lblPactorBusyNote.AutoSize = True
        Me.lblPactorBusyNote.Location = New System.Drawing.Point(55, 356)
        Me.lblPactorBusyNote.Name = "lblPactorBusyNote"
        Me.lblPactorBusyNote.Size = New System.Drawing.Size(240, 13)
        Me.lblPactorBusyNote.TabIndex = 327
        Me.lblPactorBusyNote.Text = "(Requires P4 modem with 1.17.8 or later firmware)"
        '
        'chkPactorLongpath
        '
        Me.chkPactorLongpath.AutoSize = True
        Me.chkPactorLongpath.Location = New System.Drawing.Point(40, 289)
        Me.chkPactorLongpath.Name = "chkPactorLongpath"
        Me.chkPactorLongpath.Size = New System.Drawing.Size(234, 17)
        Me.chkPactorLongpath.TabIndex = 328
        Me.chkPactorLongpath.Text = "Longpath mode allowing extra signal latency"
        Me.chkPactorLongpath.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(55, 308)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(147, 13)
        Me.Label8.TabIndex = 329
        Me.Label8.Text = "(Needed for some Flex radios)"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(282, 106)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(119, 13)
        Me.Label9.TabIndex = 330
        Me.Label9.Text = "CS Delay (milliseconds):"
        '
        'numPactorCsDelay
        '
        Me.numPactorCsDelay.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.numPactorCsDelay.Location = New System.Drawing.Point(404, 106)
        Me.numPactorCsDelay.Maximum = New Decimal(New Integer() {155, 0, 0, 0})
        Me.numPactorCsDelay.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numPactorCsDelay.Name = "numPactorCsDelay"
        Me.numPactorCsDelay.Size = New System.Drawing.Size(87, 20)
        Me.numPactorCsDelay.TabIndex = 331
        Me.numPactorCsDelay.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'chkPactorAES
        '
        Me.chkPactorAES.AutoSize = True
        Me.chkPactorAES.Location = New System.Drawing.Point(40, 233)
        Me.chkPactorAES.Name = "chkPactorAES"
        Me.chkPactorAES.Size = New System.Drawing.Size(227, 17)
        Me.chkPactorAES.TabIndex = 332
        Me.chkPactorAES.Text = "Use AES encryption (not for amateur radio)"
        Me.chkPactorAES.UseVisualStyleBackColor = True
        '
        'btnSetAESkey
        '
        Me.btnSetAESkey.Location = New System.Drawing.Point(59, 256)
        Me.btnSetAESkey.Name = "btnSetAESkey"
        Me.btnSetAESkey.Size = New System.Drawing.Size(162, 23)
        Me.btnSetAESkey.TabIndex = 333
        Me.btnSetAESkey.Text = "Set AES firmware license key"
        Me.btnSetAESkey.UseVisualStyleBackColor = True
        '
        'txtIPaddress
        '
        Me.txtIPaddress.Location = New System.Drawing.Point(165, 108)
        Me.txtIPaddress.Name = "txtIPaddress"
        Me.txtIPaddress.Size = New System.Drawing.Size(87, 20)
        Me.txtIPaddress.TabIndex = 334
        '
        'lblIPaddress
        '
        Me.lblIPaddress.AutoSize = True
        Me.lblIPaddress.Location = New System.Drawing.Point(101, 110)
        Me.lblIPaddress.Name = "lblIPaddress"
        Me.lblIPaddress.Size = New System.Drawing.Size(61, 13)
        Me.lblIPaddress.TabIndex = 335
        Me.lblIPaddress.Text = "IP Address:"
        '
        'txtIPport
        '
        Me.txtIPport.Location = New System.Drawing.Point(165, 134)
        Me.txtIPport.Name = "txtIPport"
        Me.txtIPport.Size = New System.Drawing.Size(87, 20)
        Me.txtIPport.TabIndex = 336
        '
        'lblIPport
        '
        Me.lblIPport.AutoSize = True
        Me.lblIPport.Location = New System.Drawing.Point(120, 137)
        Me.lblIPport.Name = "lblIPport"
        Me.lblIPport.Size = New System.Drawing.Size(42, 13)
        Me.lblIPport.TabIndex = 337
        Me.lblIPport.Text = "IP Port:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(301, 133)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 13)
        Me.Label2.TabIndex = 338
        Me.Label2.Text = "Number of call tries:"
        '
        'numPactorCallTries
        '
        Me.numPactorCallTries.Location = New System.Drawing.Point(404, 133)
        Me.numPactorCallTries.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numPactorCallTries.Minimum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.numPactorCallTries.Name = "numPactorCallTries"
        Me.numPactorCallTries.Size = New System.Drawing.Size(87, 20)
        Me.numPactorCallTries.TabIndex = 339
        Me.numPactorCallTries.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'PactorSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(528, 456)
        Me.Controls.Add(Me.numPactorCallTries)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblIPport)
        Me.Controls.Add(Me.txtIPport)
        Me.Controls.Add(Me.lblIPaddress)
        Me.Controls.Add(Me.txtIPaddress)
        Me.Controls.Add(Me.btnSetAESkey)
        Me.Controls.Add(Me.chkPactorAES)
        Me.Controls.Add(Me.numPactorCsDelay)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.chkPactorLongpath)
        Me.Controls.Add(Me.lblPactorBusyNote)
        Me.Controls.Add(Me.chkPactorBusy)
        Me.Controls.Add(Me.numPactorTxDelay)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbMaxPactor)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.chkFECId)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.numFSKLevel)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.numPSKLevel)
        Me.Controls.Add(Me.cmbTNCSerialBaud)
        Me.Controls.Add(Me.lblSerialBaud)
        Me.Controls.Add(Me.cmbTNCSerialPort)
        Me.Controls.Add(Me.lblSerialPort)
        Me.Controls.Add(Me.cmbTNCType)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PactorSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Pactor TNC Setup"
        CType(Me.numPSKLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numFSKLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPactorTxDelay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPactorCsDelay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPactorCallTries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbTNCType As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTNCSerialPort As System.Windows.Forms.ComboBox
    Friend WithEvents lblSerialPort As System.Windows.Forms.Label
    Friend WithEvents cmbTNCSerialBaud As System.Windows.Forms.ComboBox
    Friend WithEvents lblSerialBaud As System.Windows.Forms.Label
    Friend WithEvents numPSKLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents numFSKLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkFECId As System.Windows.Forms.CheckBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents cmbMaxPactor As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents numPactorTxDelay As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkPactorBusy As System.Windows.Forms.CheckBox
    Friend WithEvents lblPactorBusyNote As System.Windows.Forms.Label
    Friend WithEvents chkPactorLongpath As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents numPactorCsDelay As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkPactorAES As System.Windows.Forms.CheckBox
    Friend WithEvents btnSetAESkey As System.Windows.Forms.Button
    Friend WithEvents txtIPaddress As System.Windows.Forms.TextBox
    Friend WithEvents lblIPaddress As System.Windows.Forms.Label
    Friend WithEvents txtIPport As System.Windows.Forms.TextBox
    Friend WithEvents lblIPport As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents numPactorCallTries As System.Windows.Forms.NumericUpDown
End Class

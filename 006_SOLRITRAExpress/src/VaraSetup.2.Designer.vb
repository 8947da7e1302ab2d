<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VaraSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VaraSetup))
        Me.txtDataPort = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.nudCommandPort = New System.Windows.Forms.NumericUpDown()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.txtTNCAddress = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtVaraProgram = New System.Windows.Forms.TextBox()
        Me.chkAutoLaunchVara = New System.Windows.Forms.CheckBox()
        Me.chkMorseCodeId = New System.Windows.Forms.CheckBox()
        Me.cmbBandwidth = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lbl2750 = New System.Windows.Forms.Label()
        Me.chkShowVaraTNC = New System.Windows.Forms.CheckBox()
        Me.chkVaraLog = New System.Windows.Forms.CheckBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtDataPort
        '
        Me.txtDataPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtDataPort.Enabled = False
        Me.txtDataPort.Location = New System.Drawing.Point(332, 49)
        Me.txtDataPort.MaxLength = 2
        Me.txtDataPort.Name = "txtDataPort"
        Me.txtDataPort.ReadOnly = True
        Me.txtDataPort.Size = New System.Drawing.Size(73, 20)
        Me.txtDataPort.TabIndex = 5
        Me.txtDataPort.TabStop = False
        Me.txtDataPort.Text = "8501"
        Me.txtDataPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(274, 52)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 293
        Me.Label16.Text = "Data Port:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(40, 52)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(134, 13)
        Me.Label15.TabIndex = 291
        Me.Label15.Text = "Virtual TNC command port:"
        '
        'nudCommandPort
        '
        Me.nudCommandPort.Location = New System.Drawing.Point(178, 49)
        Me.nudCommandPort.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.nudCommandPort.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudCommandPort.Name = "nudCommandPort"
        Me.nudCommandPort.Size = New System.Drawing.Size(73, 20)
        Me.nudCommandPort.TabIndex = 4
        Me.nudCommandPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudCommandPort.Value = New Decimal(New Integer() {8300, 0, 0, 0})
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(226, 280)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 296
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(110, 280)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 295
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'txtTNCAddress
        '
        Me.txtTNCAddress.Location = New System.Drawing.Point(178, 20)
        Me.txtTNCAddress.Name = "txtTNCAddress"
        Me.txtTNCAddress.Size = New System.Drawing.Size(227, 20)
        Me.txtTNCAddress.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 307
        Me.Label1.Text = "Virtual TNC host address/name:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 156)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(117, 13)
        Me.Label2.TabIndex = 308
        Me.Label2.Text = "VARA Modem location:"
        '
        'txtVaraProgram
        '
        Me.txtVaraProgram.Location = New System.Drawing.Point(133, 153)
        Me.txtVaraProgram.Name = "txtVaraProgram"
        Me.txtVaraProgram.Size = New System.Drawing.Size(227, 20)
        Me.txtVaraProgram.TabIndex = 309
        '
        'chkAutoLaunchVara
        '
        Me.chkAutoLaunchVara.AutoSize = True
        Me.chkAutoLaunchVara.Location = New System.Drawing.Point(65, 189)
        Me.chkAutoLaunchVara.Name = "chkAutoLaunchVara"
        Me.chkAutoLaunchVara.Size = New System.Drawing.Size(289, 17)
        Me.chkAutoLaunchVara.TabIndex = 310
        Me.chkAutoLaunchVara.Text = "Automatically launch Vara TNC when session is opened"
        Me.chkAutoLaunchVara.UseVisualStyleBackColor = True
        '
        'chkMorseCodeId
        '
        Me.chkMorseCodeId.AutoSize = True
        Me.chkMorseCodeId.Location = New System.Drawing.Point(65, 225)
        Me.chkMorseCodeId.Name = "chkMorseCodeId"
        Me.chkMorseCodeId.Size = New System.Drawing.Size(224, 17)
        Me.chkMorseCodeId.TabIndex = 311
        Me.chkMorseCodeId.Text = "Identify with Morse code at end of session"
        Me.chkMorseCodeId.UseVisualStyleBackColor = True
        '
        'cmbBandwidth
        '
        Me.cmbBandwidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBandwidth.FormattingEnabled = True
        Me.cmbBandwidth.Items.AddRange(New Object() {"500", "2300", "2750"})
        Me.cmbBandwidth.Location = New System.Drawing.Point(178, 80)
        Me.cmbBandwidth.Name = "cmbBandwidth"
        Me.cmbBandwidth.Size = New System.Drawing.Size(72, 21)
        Me.cmbBandwidth.TabIndex = 313
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(38, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(136, 13)
        Me.Label3.TabIndex = 312
        Me.Label3.Text = "Maximum signal bandwidth:"
        '
        'lbl2750
        '
        Me.lbl2750.AutoSize = True
        Me.lbl2750.Location = New System.Drawing.Point(16, 115)
        Me.lbl2750.Name = "lbl2750"
        Me.lbl2750.Size = New System.Drawing.Size(393, 13)
        Me.lbl2750.TabIndex = 315
        Me.lbl2750.Text = "(Vara 2750 requires radio TX filter set for 100-2900 Hz and RX bandwidth of 3000)"
        '
        'chkShowVaraTNC
        '
        Me.chkShowVaraTNC.AutoSize = True
        Me.chkShowVaraTNC.Location = New System.Drawing.Point(65, 207)
        Me.chkShowVaraTNC.Name = "chkShowVaraTNC"
        Me.chkShowVaraTNC.Size = New System.Drawing.Size(247, 17)
        Me.chkShowVaraTNC.TabIndex = 316
        Me.chkShowVaraTNC.Text = "Show the Vara TNC screen when it's launched"
        Me.chkShowVaraTNC.UseVisualStyleBackColor = True
        '
        'chkVaraLog
        '
        Me.chkVaraLog.AutoSize = True
        Me.chkVaraLog.Location = New System.Drawing.Point(65, 243)
        Me.chkVaraLog.Name = "chkVaraLog"
        Me.chkVaraLog.Size = New System.Drawing.Size(220, 17)
        Me.chkVaraLog.TabIndex = 317
        Me.chkVaraLog.Text = "Log Vara commands to Vara(date).log file"
        Me.chkVaraLog.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(365, 153)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(60, 20)
        Me.btnBrowse.TabIndex = 318
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'VaraSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(438, 325)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.chkVaraLog)
        Me.Controls.Add(Me.chkShowVaraTNC)
        Me.Controls.Add(Me.lbl2750)
        Me.Controls.Add(Me.cmbBandwidth)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkMorseCodeId)
        Me.Controls.Add(Me.chkAutoLaunchVara)
        Me.Controls.Add(Me.txtVaraProgram)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtTNCAddress)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtDataPort)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.nudCommandPort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "VaraSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Vara Setup"
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WINMORSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WINMORSetup))
        Me.txtDataPort = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.nudCommandPort = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbPlayback = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cmbCapture = New System.Windows.Forms.ComboBox()
        Me.chkMorseCodeId = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.nudDriveLevel = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbBandwidth = New System.Windows.Forms.ComboBox()
        Me.btnTwoToneTest = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnDSPTest = New System.Windows.Forms.Button()
        Me.btnRadio = New System.Windows.Forms.Button()
        Me.txtTNCAddress = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDriveLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtDataPort
        '
        Me.txtDataPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtDataPort.Enabled = False
        Me.txtDataPort.Location = New System.Drawing.Point(333, 102)
        Me.txtDataPort.MaxLength = 2
        Me.txtDataPort.Name = "txtDataPort"
        Me.txtDataPort.Size = New System.Drawing.Size(73, 20)
        Me.txtDataPort.TabIndex = 292
        Me.txtDataPort.Text = "8501"
        Me.txtDataPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(268, 105)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 293
        Me.Label16.Text = "Data Port:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(36, 105)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(136, 13)
        Me.Label15.TabIndex = 291
        Me.Label15.Text = "Virtual TNC Command Port:"
        '
        'nudCommandPort
        '
        Me.nudCommandPort.Location = New System.Drawing.Point(176, 102)
        Me.nudCommandPort.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.nudCommandPort.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudCommandPort.Name = "nudCommandPort"
        Me.nudCommandPort.Size = New System.Drawing.Size(73, 20)
        Me.nudCommandPort.TabIndex = 290
        Me.nudCommandPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudCommandPort.Value = New Decimal(New Integer() {8500, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(29, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(141, 13)
        Me.Label6.TabIndex = 289
        Me.Label6.Text = "WINMOR Playback Device:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbPlayback
        '
        Me.cmbPlayback.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPlayback.FormattingEnabled = True
        Me.cmbPlayback.Location = New System.Drawing.Point(176, 45)
        Me.cmbPlayback.MaxDropDownItems = 24
        Me.cmbPlayback.Name = "cmbPlayback"
        Me.cmbPlayback.Size = New System.Drawing.Size(230, 21)
        Me.cmbPlayback.TabIndex = 287
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(36, 19)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(134, 13)
        Me.Label14.TabIndex = 288
        Me.Label14.Text = "WINMOR Capture Device:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbCapture
        '
        Me.cmbCapture.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCapture.FormattingEnabled = True
        Me.cmbCapture.Location = New System.Drawing.Point(176, 16)
        Me.cmbCapture.MaxDropDownItems = 24
        Me.cmbCapture.Name = "cmbCapture"
        Me.cmbCapture.Size = New System.Drawing.Size(230, 21)
        Me.cmbCapture.TabIndex = 286
        '
        'chkMorseCodeId
        '
        Me.chkMorseCodeId.AutoSize = True
        Me.chkMorseCodeId.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMorseCodeId.Location = New System.Drawing.Point(446, 23)
        Me.chkMorseCodeId.Name = "chkMorseCodeId"
        Me.chkMorseCodeId.Size = New System.Drawing.Size(142, 17)
        Me.chkMorseCodeId.TabIndex = 294
        Me.chkMorseCodeId.Text = "Identify with Morse Code"
        Me.chkMorseCodeId.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(537, 122)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 296
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(421, 122)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 295
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(266, 134)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(64, 13)
        Me.Label12.TabIndex = 301
        Me.Label12.Text = "Drive Level:"
        '
        'nudDriveLevel
        '
        Me.nudDriveLevel.Location = New System.Drawing.Point(333, 131)
        Me.nudDriveLevel.Name = "nudDriveLevel"
        Me.nudDriveLevel.Size = New System.Drawing.Size(48, 20)
        Me.nudDriveLevel.TabIndex = 300
        Me.nudDriveLevel.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudDriveLevel.Value = New Decimal(New Integer() {90, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 134)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(167, 13)
        Me.Label3.TabIndex = 297
        Me.Label3.Text = "Inbound Session Bandwidth (Hz) :"
        '
        'cmbBandwidth
        '
        Me.cmbBandwidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBandwidth.FormattingEnabled = True
        Me.cmbBandwidth.Items.AddRange(New Object() {"500", "1600"})
        Me.cmbBandwidth.Location = New System.Drawing.Point(176, 131)
        Me.cmbBandwidth.Name = "cmbBandwidth"
        Me.cmbBandwidth.Size = New System.Drawing.Size(73, 21)
        Me.cmbBandwidth.TabIndex = 298
        '
        'btnTwoToneTest
        '
        Me.btnTwoToneTest.Location = New System.Drawing.Point(421, 87)
        Me.btnTwoToneTest.Name = "btnTwoToneTest"
        Me.btnTwoToneTest.Size = New System.Drawing.Size(98, 29)
        Me.btnTwoToneTest.TabIndex = 302
        Me.btnTwoToneTest.Text = "Two-Tone Test"
        Me.btnTwoToneTest.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(537, 52)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(98, 29)
        Me.btnHelp.TabIndex = 303
        Me.btnHelp.Text = "Setup Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnDSPTest
        '
        Me.btnDSPTest.Location = New System.Drawing.Point(537, 86)
        Me.btnDSPTest.Name = "btnDSPTest"
        Me.btnDSPTest.Size = New System.Drawing.Size(98, 29)
        Me.btnDSPTest.TabIndex = 304
        Me.btnDSPTest.Text = "DSP Test"
        Me.btnDSPTest.UseVisualStyleBackColor = True
        '
        'btnRadio
        '
        Me.btnRadio.Location = New System.Drawing.Point(421, 52)
        Me.btnRadio.Name = "btnRadio"
        Me.btnRadio.Size = New System.Drawing.Size(98, 29)
        Me.btnRadio.TabIndex = 305
        Me.btnRadio.Text = "Radio Setup"
        Me.btnRadio.UseVisualStyleBackColor = True
        '
        'txtTNCAddress
        '
        Me.txtTNCAddress.Location = New System.Drawing.Point(178, 73)
        Me.txtTNCAddress.Name = "txtTNCAddress"
        Me.txtTNCAddress.Size = New System.Drawing.Size(227, 20)
        Me.txtTNCAddress.TabIndex = 306
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 76)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 307
        Me.Label1.Text = "Virtual TNC host address/name:"
        '
        'WINMORSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(642, 161)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtTNCAddress)
        Me.Controls.Add(Me.btnRadio)
        Me.Controls.Add(Me.btnDSPTest)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnTwoToneTest)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.nudDriveLevel)
        Me.Controls.Add(Me.cmbBandwidth)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkMorseCodeId)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtDataPort)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.nudCommandPort)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbPlayback)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.cmbCapture)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WINMORSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " WINMOR Setup"
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDriveLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnTwoToneTest As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnDSPTest As System.Windows.Forms.Button
    Friend WithEvents btnRadio As System.Windows.Forms.Button
    Friend WithEvents txtDataPort As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nudCommandPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbPlayback As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cmbCapture As System.Windows.Forms.ComboBox
    Friend WithEvents chkMorseCodeId As System.Windows.Forms.CheckBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents nudDriveLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbBandwidth As System.Windows.Forms.ComboBox
    Friend WithEvents txtTNCAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BestChannelSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BestChannelSetup))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbMinPactorLevel = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtMinAutoSNR = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtMaxBias = New System.Windows.Forms.TextBox()
        Me.chkBestChanOnlyMPS = New System.Windows.Forms.CheckBox()
        Me.lblMinDistanceUnits = New System.Windows.Forms.Label()
        Me.txtMinimumDistance = New System.Windows.Forms.TextBox()
        Me.lblMinDistance = New System.Windows.Forms.Label()
        Me.cmbMinVaraBW = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtSettleTime = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtFreeSeconds = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtMinimumPathQuality = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtAllowedFrequencies = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.txtExcludedSOLRITRA = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.gbInterval = New System.Windows.Forms.GroupBox()
        Me.cmbTime = New System.Windows.Forms.ComboBox()
        Me.btnShowCallHistory = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.gbInterval.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(62, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 13)
        Me.Label1.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(63, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(110, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Minimum Pactor level:"
        '
        'cmbMinPactorLevel
        '
        Me.cmbMinPactorLevel.FormattingEnabled = True
        Me.cmbMinPactorLevel.Location = New System.Drawing.Point(174, 26)
        Me.cmbMinPactorLevel.Name = "cmbMinPactorLevel"
        Me.cmbMinPactorLevel.Size = New System.Drawing.Size(50, 21)
        Me.cmbMinPactorLevel.TabIndex = 4
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.txtMinAutoSNR)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtMaxBias)
        Me.GroupBox1.Controls.Add(Me.chkBestChanOnlyMPS)
        Me.GroupBox1.Controls.Add(Me.lblMinDistanceUnits)
        Me.GroupBox1.Controls.Add(Me.txtMinimumDistance)
        Me.GroupBox1.Controls.Add(Me.lblMinDistance)
        Me.GroupBox1.Controls.Add(Me.cmbMinVaraBW)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.txtSettleTime)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtFreeSeconds)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtMinimumPathQuality)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.cmbMinPactorLevel)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(27, 20)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(299, 277)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Options for Automatic Connection Feature"
        '
        'txtMinAutoSNR
        '
        Me.txtMinAutoSNR.Location = New System.Drawing.Point(174, 211)
        Me.txtMinAutoSNR.Name = "txtMinAutoSNR"
        Me.txtMinAutoSNR.Size = New System.Drawing.Size(50, 20)
        Me.txtMinAutoSNR.TabIndex = 24
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(71, 214)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(102, 13)
        Me.Label11.TabIndex = 23
        Me.Label11.Text = "Minimum Vara SNR:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 187)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(163, 13)
        Me.Label10.TabIndex = 22
        Me.Label10.Text = "Max call history propagation bias:"
        '
        'txtMaxBias
        '
        Me.txtMaxBias.Location = New System.Drawing.Point(174, 183)
        Me.txtMaxBias.Name = "txtMaxBias"
        Me.txtMaxBias.Size = New System.Drawing.Size(50, 20)
        Me.txtMaxBias.TabIndex = 21
        '
        'chkBestChanOnlyMPS
        '
        Me.chkBestChanOnlyMPS.AutoSize = True
        Me.chkBestChanOnlyMPS.Location = New System.Drawing.Point(9, 242)
        Me.chkBestChanOnlyMPS.Name = "chkBestChanOnlyMPS"
        Me.chkBestChanOnlyMPS.Size = New System.Drawing.Size(281, 17)
        Me.chkBestChanOnlyMPS.TabIndex = 20
        Me.chkBestChanOnlyMPS.Text = "Restrict radio-only connections to your registered MPS"
        Me.chkBestChanOnlyMPS.UseVisualStyleBackColor = True
        '
        'lblMinDistanceUnits
        '
        Me.lblMinDistanceUnits.AutoSize = True
        Me.lblMinDistanceUnits.Location = New System.Drawing.Point(227, 108)
        Me.lblMinDistanceUnits.Name = "lblMinDistanceUnits"
        Me.lblMinDistanceUnits.Size = New System.Drawing.Size(54, 13)
        Me.lblMinDistanceUnits.TabIndex = 19
        Me.lblMinDistanceUnits.Text = "kilometers"
        '
        'txtMinimumDistance
        '
        Me.txtMinimumDistance.Location = New System.Drawing.Point(174, 105)
        Me.txtMinimumDistance.Name = "txtMinimumDistance"
        Me.txtMinimumDistance.Size = New System.Drawing.Size(50, 20)
        Me.txtMinimumDistance.TabIndex = 17
        '
        'lblMinDistance
        '
        Me.lblMinDistance.AutoSize = True
        Me.lblMinDistance.Location = New System.Drawing.Point(51, 107)
        Me.lblMinDistance.Name = "lblMinDistance"
        Me.lblMinDistance.Size = New System.Drawing.Size(122, 13)
        Me.lblMinDistance.TabIndex = 16
        Me.lblMinDistance.Text = "Minimum distance away:"
        '
        'cmbMinVaraBW
        '
        Me.cmbMinVaraBW.FormattingEnabled = True
        Me.cmbMinVaraBW.Items.AddRange(New Object() {"500", "2300", "2750"})
        Me.cmbMinVaraBW.Location = New System.Drawing.Point(174, 53)
        Me.cmbMinVaraBW.Name = "cmbMinVaraBW"
        Me.cmbMinVaraBW.Size = New System.Drawing.Size(50, 21)
        Me.cmbMinVaraBW.TabIndex = 15
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(45, 56)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(128, 13)
        Me.Label8.TabIndex = 14
        Me.Label8.Text = "Minimum Vara bandwidth:"
        '
        'txtSettleTime
        '
        Me.txtSettleTime.Location = New System.Drawing.Point(174, 131)
        Me.txtSettleTime.Name = "txtSettleTime"
        Me.txtSettleTime.Size = New System.Drawing.Size(50, 20)
        Me.txtSettleTime.TabIndex = 13
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(35, 134)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(138, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Seconds for status to settle:"
        '
        'txtFreeSeconds
        '
        Me.txtFreeSeconds.Location = New System.Drawing.Point(174, 157)
        Me.txtFreeSeconds.Name = "txtFreeSeconds"
        Me.txtFreeSeconds.Size = New System.Drawing.Size(50, 20)
        Me.txtFreeSeconds.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(78, 160)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(95, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Seconds not busy:"
        '
        'txtMinimumPathQuality
        '
        Me.txtMinimumPathQuality.Location = New System.Drawing.Point(174, 79)
        Me.txtMinimumPathQuality.Name = "txtMinimumPathQuality"
        Me.txtMinimumPathQuality.Size = New System.Drawing.Size(50, 20)
        Me.txtMinimumPathQuality.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(65, 82)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(108, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Minimum path quality:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtAllowedFrequencies)
        Me.GroupBox2.Location = New System.Drawing.Point(355, 20)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(255, 187)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Allowed Frequency Ranges"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 41)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(134, 20)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "xxxxx.xxx-xxxxx.xxx"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(203, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Specify one range per line in kHz"
        '
        'txtAllowedFrequencies
        '
        Me.txtAllowedFrequencies.AcceptsReturn = True
        Me.txtAllowedFrequencies.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.txtAllowedFrequencies.Location = New System.Drawing.Point(19, 76)
        Me.txtAllowedFrequencies.Multiline = True
        Me.txtAllowedFrequencies.Name = "txtAllowedFrequencies"
        Me.txtAllowedFrequencies.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtAllowedFrequencies.Size = New System.Drawing.Size(213, 86)
        Me.txtAllowedFrequencies.TabIndex = 2
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(177, 439)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(89, 28)
        Me.btnSave.TabIndex = 8
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(325, 439)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(89, 28)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'txtExcludedSOLRITRA
        '
        Me.txtExcludedSOLRITRA.AcceptsReturn = True
        Me.txtExcludedSOLRITRA.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtExcludedSOLRITRA.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.txtExcludedSOLRITRA.Location = New System.Drawing.Point(69, 50)
        Me.txtExcludedSOLRITRA.Multiline = True
        Me.txtExcludedSOLRITRA.Name = "txtExcludedSOLRITRA"
        Me.txtExcludedSOLRITRA.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtExcludedSOLRITRA.Size = New System.Drawing.Size(103, 86)
        Me.txtExcludedSOLRITRA.TabIndex = 19
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.txtExcludedSOLRITRA)
        Me.GroupBox3.Location = New System.Drawing.Point(355, 226)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(255, 163)
        Me.GroupBox3.TabIndex = 20
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Excluded SOLRITRA"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.Label9.Location = New System.Drawing.Point(36, 22)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(175, 16)
        Me.Label9.TabIndex = 20
        Me.Label9.Text = "Specify one callsign per line"
        '
        'gbInterval
        '
        Me.gbInterval.Controls.Add(Me.cmbTime)
        Me.gbInterval.Location = New System.Drawing.Point(27, 351)
        Me.gbInterval.Name = "gbInterval"
        Me.gbInterval.Size = New System.Drawing.Size(299, 67)
        Me.gbInterval.TabIndex = 21
        Me.gbInterval.TabStop = False
        Me.gbInterval.Text = "Auto Connection Interval"
        '
        'cmbTime
        '
        Me.cmbTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTime.FormattingEnabled = True
        Me.cmbTime.Items.AddRange(New Object() {"Disabled", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "3 Hours", "4 Hours", "5 Hours", "6 Hours", "7 Hours", "8 Hours", "12 Hours", "24 Hours"})
        Me.cmbTime.Location = New System.Drawing.Point(44, 25)
        Me.cmbTime.Name = "cmbTime"
        Me.cmbTime.Size = New System.Drawing.Size(153, 21)
        Me.cmbTime.TabIndex = 0
        '
        'btnShowCallHistory
        '
        Me.btnShowCallHistory.Location = New System.Drawing.Point(102, 310)
        Me.btnShowCallHistory.Name = "btnShowCallHistory"
        Me.btnShowCallHistory.Size = New System.Drawing.Size(141, 28)
        Me.btnShowCallHistory.TabIndex = 22
        Me.btnShowCallHistory.Text = "Show Call History"
        Me.btnShowCallHistory.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(227, 215)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(20, 13)
        Me.Label12.TabIndex = 25
        Me.Label12.Text = "dB"
        '
        'BestChannelSetup
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(649, 487)
        Me.Controls.Add(Me.btnShowCallHistory)
        Me.Controls.Add(Me.gbInterval)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BestChannelSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Auto-Connect Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.gbInterval.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbMinPactorLevel As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtFreeSeconds As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtMinimumPathQuality As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtSettleTime As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbMinVaraBW As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtMinimumDistance As System.Windows.Forms.TextBox
    Friend WithEvents lblMinDistance As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtAllowedFrequencies As System.Windows.Forms.TextBox
    Friend WithEvents lblMinDistanceUnits As System.Windows.Forms.Label
    Friend WithEvents txtExcludedSOLRITRA As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents gbInterval As System.Windows.Forms.GroupBox
    Friend WithEvents cmbTime As System.Windows.Forms.ComboBox
    Friend WithEvents chkBestChanOnlyMPS As System.Windows.Forms.CheckBox
    Friend WithEvents txtMaxBias As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnShowCallHistory As System.Windows.Forms.Button
    Friend WithEvents txtMinAutoSNR As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
End Class

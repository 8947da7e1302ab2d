<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogPropParameters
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogPropParameters))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkIncludeMUF = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRFPower = New System.Windows.Forms.TextBox()
        Me.txtMinAngle = New System.Windows.Forms.TextBox()
        Me.txtMultipathDelay = New System.Windows.Forms.TextBox()
        Me.txtMultipathTolerance = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtManmadeNoise = New System.Windows.Forms.TextBox()
        Me.btnSetDefaults = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtSFIdelta = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtMinQualityGreen = New System.Windows.Forms.TextBox()
        Me.txtMinQualityYellow = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(65, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(119, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Radiated power (watts):"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(81, 81)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Multipath delay (ms):"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(62, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(122, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Multipath tolerance (dB):"
        '
        'chkIncludeMUF
        '
        Me.chkIncludeMUF.AutoSize = True
        Me.chkIncludeMUF.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkIncludeMUF.Location = New System.Drawing.Point(113, 162)
        Me.chkIncludeMUF.Name = "chkIncludeMUF"
        Me.chkIncludeMUF.Size = New System.Drawing.Size(87, 17)
        Me.chkIncludeMUF.TabIndex = 3
        Me.chkIncludeMUF.Text = "Include MUF"
        Me.chkIncludeMUF.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(42, 54)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(142, 13)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Min. takeoff angle (degrees):"
        '
        'txtRFPower
        '
        Me.txtRFPower.Location = New System.Drawing.Point(186, 25)
        Me.txtRFPower.Name = "txtRFPower"
        Me.txtRFPower.Size = New System.Drawing.Size(50, 20)
        Me.txtRFPower.TabIndex = 6
        '
        'txtMinAngle
        '
        Me.txtMinAngle.Location = New System.Drawing.Point(186, 52)
        Me.txtMinAngle.Name = "txtMinAngle"
        Me.txtMinAngle.Size = New System.Drawing.Size(50, 20)
        Me.txtMinAngle.TabIndex = 7
        '
        'txtMultipathDelay
        '
        Me.txtMultipathDelay.Location = New System.Drawing.Point(186, 79)
        Me.txtMultipathDelay.Name = "txtMultipathDelay"
        Me.txtMultipathDelay.Size = New System.Drawing.Size(50, 20)
        Me.txtMultipathDelay.TabIndex = 8
        '
        'txtMultipathTolerance
        '
        Me.txtMultipathTolerance.Location = New System.Drawing.Point(186, 106)
        Me.txtMultipathTolerance.Name = "txtMultipathTolerance"
        Me.txtMultipathTolerance.Size = New System.Drawing.Size(50, 20)
        Me.txtMultipathTolerance.TabIndex = 9
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(61, 307)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 10
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(171, 307)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(23, 136)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(161, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Local noise at 3 MHz (-dBw/Hz):"
        '
        'txtManmadeNoise
        '
        Me.txtManmadeNoise.Location = New System.Drawing.Point(186, 133)
        Me.txtManmadeNoise.Name = "txtManmadeNoise"
        Me.txtManmadeNoise.Size = New System.Drawing.Size(50, 20)
        Me.txtManmadeNoise.TabIndex = 13
        '
        'btnSetDefaults
        '
        Me.btnSetDefaults.Location = New System.Drawing.Point(64, 227)
        Me.btnSetDefaults.Name = "btnSetDefaults"
        Me.btnSetDefaults.Size = New System.Drawing.Size(134, 23)
        Me.btnSetDefaults.TabIndex = 14
        Me.btnSetDefaults.Text = "Load Default Values"
        Me.btnSetDefaults.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtSFIdelta)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.btnSetDefaults)
        Me.GroupBox1.Controls.Add(Me.txtManmadeNoise)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtMultipathTolerance)
        Me.GroupBox1.Controls.Add(Me.txtMultipathDelay)
        Me.GroupBox1.Controls.Add(Me.txtMinAngle)
        Me.GroupBox1.Controls.Add(Me.txtRFPower)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.chkIncludeMUF)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 20)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(265, 265)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Propagation Calculation Parameters"
        '
        'txtSFIdelta
        '
        Me.txtSFIdelta.Location = New System.Drawing.Point(186, 188)
        Me.txtSFIdelta.Name = "txtSFIdelta"
        Me.txtSFIdelta.Size = New System.Drawing.Size(50, 20)
        Me.txtSFIdelta.TabIndex = 16
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(13, 190)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(171, 13)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "SFI change requiring prop. update:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(11, 61)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(131, 13)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Min path quality for yellow:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(13, 33)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(129, 13)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = "Min path quality for green:"
        '
        'txtMinQualityGreen
        '
        Me.txtMinQualityGreen.Location = New System.Drawing.Point(143, 30)
        Me.txtMinQualityGreen.Name = "txtMinQualityGreen"
        Me.txtMinQualityGreen.Size = New System.Drawing.Size(39, 20)
        Me.txtMinQualityGreen.TabIndex = 18
        '
        'txtMinQualityYellow
        '
        Me.txtMinQualityYellow.Location = New System.Drawing.Point(143, 58)
        Me.txtMinQualityYellow.Name = "txtMinQualityYellow"
        Me.txtMinQualityYellow.Size = New System.Drawing.Size(39, 20)
        Me.txtMinQualityYellow.TabIndex = 19
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtMinQualityYellow)
        Me.GroupBox2.Controls.Add(Me.txtMinQualityGreen)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Location = New System.Drawing.Point(318, 20)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(230, 99)
        Me.GroupBox2.TabIndex = 20
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Minimum Path Quality for Propagation Colors"
        '
        'DialogPropParameters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(566, 350)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogPropParameters"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Propagation Parameters"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents chkIncludeMUF As CheckBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtRFPower As TextBox
    Friend WithEvents txtMinAngle As TextBox
    Friend WithEvents txtMultipathDelay As TextBox
    Friend WithEvents txtMultipathTolerance As TextBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents txtManmadeNoise As TextBox
    Friend WithEvents btnSetDefaults As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtSFIdelta As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents txtMinQualityGreen As TextBox
    Friend WithEvents txtMinQualityYellow As TextBox
    Friend WithEvents GroupBox2 As GroupBox
End Class

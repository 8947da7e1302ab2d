<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GridSquare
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GridSquare))
        Me.lblGridSquare = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rdoSouth = New System.Windows.Forms.RadioButton()
        Me.rdoNorth = New System.Windows.Forms.RadioButton()
        Me.txtLatitudeMinutes = New System.Windows.Forms.MaskedTextBox()
        Me.txtLatitudeDegrees = New System.Windows.Forms.MaskedTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rdoEast = New System.Windows.Forms.RadioButton()
        Me.rdoWest = New System.Windows.Forms.RadioButton()
        Me.txtLongitudeMinutes = New System.Windows.Forms.MaskedTextBox()
        Me.txtLongitudeDegrees = New System.Windows.Forms.MaskedTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnCalculate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnAccept = New System.Windows.Forms.Button()
        Me.btnUseGPSPosition = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblGridSquare
        '
        Me.lblGridSquare.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblGridSquare.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGridSquare.Location = New System.Drawing.Point(122, 31)
        Me.lblGridSquare.Name = "lblGridSquare"
        Me.lblGridSquare.Size = New System.Drawing.Size(100, 23)
        Me.lblGridSquare.TabIndex = 0
        Me.lblGridSquare.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rdoSouth)
        Me.GroupBox1.Controls.Add(Me.rdoNorth)
        Me.GroupBox1.Controls.Add(Me.txtLatitudeMinutes)
        Me.GroupBox1.Controls.Add(Me.txtLatitudeDegrees)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 57)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(312, 49)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Latitude"
        '
        'rdoSouth
        '
        Me.rdoSouth.AutoSize = True
        Me.rdoSouth.Location = New System.Drawing.Point(266, 17)
        Me.rdoSouth.Name = "rdoSouth"
        Me.rdoSouth.Size = New System.Drawing.Size(32, 17)
        Me.rdoSouth.TabIndex = 4
        Me.rdoSouth.TabStop = True
        Me.rdoSouth.Text = "S"
        Me.rdoSouth.UseVisualStyleBackColor = True
        '
        'rdoNorth
        '
        Me.rdoNorth.AutoSize = True
        Me.rdoNorth.Checked = True
        Me.rdoNorth.Location = New System.Drawing.Point(227, 17)
        Me.rdoNorth.Name = "rdoNorth"
        Me.rdoNorth.Size = New System.Drawing.Size(33, 17)
        Me.rdoNorth.TabIndex = 3
        Me.rdoNorth.TabStop = True
        Me.rdoNorth.Text = "N"
        Me.rdoNorth.UseVisualStyleBackColor = True
        '
        'txtLatitudeMinutes
        '
        Me.txtLatitudeMinutes.Location = New System.Drawing.Point(155, 16)
        Me.txtLatitudeMinutes.Name = "txtLatitudeMinutes"
        Me.txtLatitudeMinutes.Size = New System.Drawing.Size(61, 20)
        Me.txtLatitudeMinutes.TabIndex = 1
        Me.txtLatitudeMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLatitudeDegrees
        '
        Me.txtLatitudeDegrees.Location = New System.Drawing.Point(68, 16)
        Me.txtLatitudeDegrees.Name = "txtLatitudeDegrees"
        Me.txtLatitudeDegrees.Size = New System.Drawing.Size(31, 20)
        Me.txtLatitudeDegrees.TabIndex = 0
        Me.txtLatitudeDegrees.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(105, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Minutes"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Degrees"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rdoEast)
        Me.GroupBox2.Controls.Add(Me.rdoWest)
        Me.GroupBox2.Controls.Add(Me.txtLongitudeMinutes)
        Me.GroupBox2.Controls.Add(Me.txtLongitudeDegrees)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 112)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(312, 49)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Longitude"
        '
        'rdoEast
        '
        Me.rdoEast.AutoSize = True
        Me.rdoEast.Location = New System.Drawing.Point(266, 17)
        Me.rdoEast.Name = "rdoEast"
        Me.rdoEast.Size = New System.Drawing.Size(32, 17)
        Me.rdoEast.TabIndex = 4
        Me.rdoEast.TabStop = True
        Me.rdoEast.Text = "E"
        Me.rdoEast.UseVisualStyleBackColor = True
        '
        'rdoWest
        '
        Me.rdoWest.AutoSize = True
        Me.rdoWest.Checked = True
        Me.rdoWest.Location = New System.Drawing.Point(227, 17)
        Me.rdoWest.Name = "rdoWest"
        Me.rdoWest.Size = New System.Drawing.Size(36, 17)
        Me.rdoWest.TabIndex = 3
        Me.rdoWest.TabStop = True
        Me.rdoWest.Text = "W"
        Me.rdoWest.UseVisualStyleBackColor = True
        '
        'txtLongitudeMinutes
        '
        Me.txtLongitudeMinutes.Location = New System.Drawing.Point(155, 16)
        Me.txtLongitudeMinutes.Name = "txtLongitudeMinutes"
        Me.txtLongitudeMinutes.Size = New System.Drawing.Size(61, 20)
        Me.txtLongitudeMinutes.TabIndex = 1
        Me.txtLongitudeMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtLongitudeDegrees
        '
        Me.txtLongitudeDegrees.Location = New System.Drawing.Point(68, 16)
        Me.txtLongitudeDegrees.Name = "txtLongitudeDegrees"
        Me.txtLongitudeDegrees.Size = New System.Drawing.Size(31, 20)
        Me.txtLongitudeDegrees.TabIndex = 0
        Me.txtLongitudeDegrees.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(105, 19)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Minutes"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(47, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Degrees"
        '
        'btnCalculate
        '
        Me.btnCalculate.Location = New System.Drawing.Point(41, 213)
        Me.btnCalculate.Name = "btnCalculate"
        Me.btnCalculate.Size = New System.Drawing.Size(79, 26)
        Me.btnCalculate.TabIndex = 3
        Me.btnCalculate.Text = "Calculate"
        Me.btnCalculate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(225, 212)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(79, 26)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(37, 9)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(271, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Enter latitude and longitude to create a new grid square."
        '
        'btnAccept
        '
        Me.btnAccept.Location = New System.Drawing.Point(133, 212)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.Size = New System.Drawing.Size(79, 26)
        Me.btnAccept.TabIndex = 4
        Me.btnAccept.Text = "Accept"
        Me.btnAccept.UseVisualStyleBackColor = True
        '
        'btnUseGPSPosition
        '
        Me.btnUseGPSPosition.Location = New System.Drawing.Point(114, 172)
        Me.btnUseGPSPosition.Name = "btnUseGPSPosition"
        Me.btnUseGPSPosition.Size = New System.Drawing.Size(117, 25)
        Me.btnUseGPSPosition.TabIndex = 12
        Me.btnUseGPSPosition.Text = "Use GPS Position"
        Me.btnUseGPSPosition.UseVisualStyleBackColor = True
        '
        'GridSquare
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(344, 255)
        Me.Controls.Add(Me.btnUseGPSPosition)
        Me.Controls.Add(Me.btnAccept)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnCalculate)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblGridSquare)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GridSquare"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Calculate Grid Square"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblGridSquare As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rdoSouth As RadioButton
    Friend WithEvents rdoNorth As RadioButton
    Friend WithEvents txtLatitudeMinutes As MaskedTextBox
    Friend WithEvents txtLatitudeDegrees As MaskedTextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents rdoEast As RadioButton
    Friend WithEvents rdoWest As RadioButton
    Friend WithEvents txtLongitudeMinutes As MaskedTextBox
    Friend WithEvents txtLongitudeDegrees As MaskedTextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents btnCalculate As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents btnAccept As Button
    Friend WithEvents btnUseGPSPosition As Button
End Class

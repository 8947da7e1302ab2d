<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TwArdopSetup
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
        Me.chkMorseCodeId = New System.Windows.Forms.CheckBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbBandwidth = New System.Windows.Forms.ComboBox()
        Me.cmbTNCSerialBaud = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbTNCSerialPort = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtTxLevel = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRxLevel = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'chkMorseCodeId
        '
        Me.chkMorseCodeId.AutoSize = True
        Me.chkMorseCodeId.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMorseCodeId.Location = New System.Drawing.Point(35, 15)
        Me.chkMorseCodeId.Name = "chkMorseCodeId"
        Me.chkMorseCodeId.Size = New System.Drawing.Size(142, 17)
        Me.chkMorseCodeId.TabIndex = 0
        Me.chkMorseCodeId.Text = "Identify with Morse Code"
        Me.chkMorseCodeId.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(169, 208)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 296
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(53, 208)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 295
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(30, 101)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 13)
        Me.Label3.TabIndex = 297
        Me.Label3.Text = "Session Bandwidth:"
        '
        'cmbBandwidth
        '
        Me.cmbBandwidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBandwidth.FormattingEnabled = True
        Me.cmbBandwidth.Items.AddRange(New Object() {"500", "2500"})
        Me.cmbBandwidth.Location = New System.Drawing.Point(133, 98)
        Me.cmbBandwidth.Name = "cmbBandwidth"
        Me.cmbBandwidth.Size = New System.Drawing.Size(72, 21)
        Me.cmbBandwidth.TabIndex = 298
        '
        'cmbTNCSerialBaud
        '
        Me.cmbTNCSerialBaud.FormattingEnabled = True
        Me.cmbTNCSerialBaud.Items.AddRange(New Object() {"9600", "19200", "38400", "57600", "115200"})
        Me.cmbTNCSerialBaud.Location = New System.Drawing.Point(133, 69)
        Me.cmbTNCSerialBaud.Name = "cmbTNCSerialBaud"
        Me.cmbTNCSerialBaud.Size = New System.Drawing.Size(87, 21)
        Me.cmbTNCSerialBaud.TabIndex = 318
        Me.cmbTNCSerialBaud.Text = "57600"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 13)
        Me.Label2.TabIndex = 320
        Me.Label2.Text = "Serial Port Baud Rate:"
        '
        'cmbTNCSerialPort
        '
        Me.cmbTNCSerialPort.FormattingEnabled = True
        Me.cmbTNCSerialPort.Location = New System.Drawing.Point(133, 41)
        Me.cmbTNCSerialPort.Name = "cmbTNCSerialPort"
        Me.cmbTNCSerialPort.Size = New System.Drawing.Size(87, 21)
        Me.cmbTNCSerialPort.TabIndex = 317
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(47, 44)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 13)
        Me.Label4.TabIndex = 319
        Me.Label4.Text = "TNC Serial Port:"
        '
        'txtTxLevel
        '
        Me.txtTxLevel.Location = New System.Drawing.Point(133, 130)
        Me.txtTxLevel.Name = "txtTxLevel"
        Me.txtTxLevel.Size = New System.Drawing.Size(72, 20)
        Me.txtTxLevel.TabIndex = 321
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(77, 133)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 322
        Me.Label1.Text = "TX Level:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(208, 133)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 13)
        Me.Label5.TabIndex = 323
        Me.Label5.Text = "(0 - 3000)"
        '
        'txtRxLevel
        '
        Me.txtRxLevel.Location = New System.Drawing.Point(133, 156)
        Me.txtRxLevel.Name = "txtRxLevel"
        Me.txtRxLevel.Size = New System.Drawing.Size(72, 20)
        Me.txtRxLevel.TabIndex = 324
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(76, 159)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(54, 13)
        Me.Label6.TabIndex = 325
        Me.Label6.Text = "RX Level:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(208, 159)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(123, 13)
        Me.Label7.TabIndex = 326
        Me.Label7.Text = "(0 - 3000, 0 = Automatic)"
        '
        'TwArdopSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(333, 262)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtRxLevel)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtTxLevel)
        Me.Controls.Add(Me.cmbTNCSerialBaud)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbTNCSerialPort)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmbBandwidth)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkMorseCodeId)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TwArdopSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Timewave Ardop Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkMorseCodeId As CheckBox
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnUpdate As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents cmbBandwidth As ComboBox
    Friend WithEvents cmbTNCSerialBaud As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbTNCSerialPort As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtTxLevel As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtRxLevel As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetIridiumGoSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetIridiumGoSetup))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPhoneNumber = New System.Windows.Forms.TextBox()
        Me.btnSetDefaultValues = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtConnectingTimeout = New System.Windows.Forms.TextBox()
        Me.chkAutoReconnect = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtMaxReconnectionTries = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtMinSignalStrength = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkDetailedLogging = New System.Windows.Forms.CheckBox()
        Me.chkLogSatSignalStrength = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtPortNumber = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(66, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "User name:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(71, 49)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Password:"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(127, 14)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(136, 20)
        Me.txtUserName.TabIndex = 3
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(127, 47)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(136, 20)
        Me.txtPassword.TabIndex = 4
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(42, 405)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(80, 24)
        Me.btnSave.TabIndex = 6
        Me.btnSave.TabStop = False
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(164, 405)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(76, 177)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(51, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Phone #:"
        '
        'txtPhoneNumber
        '
        Me.txtPhoneNumber.Location = New System.Drawing.Point(127, 175)
        Me.txtPhoneNumber.Name = "txtPhoneNumber"
        Me.txtPhoneNumber.Size = New System.Drawing.Size(136, 20)
        Me.txtPhoneNumber.TabIndex = 6
        Me.txtPhoneNumber.Text = "0088160000330"
        '
        'btnSetDefaultValues
        '
        Me.btnSetDefaultValues.Location = New System.Drawing.Point(127, 264)
        Me.btnSetDefaultValues.Name = "btnSetDefaultValues"
        Me.btnSetDefaultValues.Size = New System.Drawing.Size(136, 20)
        Me.btnSetDefaultValues.TabIndex = 10
        Me.btnSetDefaultValues.TabStop = False
        Me.btnSetDefaultValues.Text = "Set Default Values"
        Me.btnSetDefaultValues.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 83)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(116, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Connect timeout (sec.):"
        '
        'txtConnectingTimeout
        '
        Me.txtConnectingTimeout.Location = New System.Drawing.Point(127, 81)
        Me.txtConnectingTimeout.Name = "txtConnectingTimeout"
        Me.txtConnectingTimeout.Size = New System.Drawing.Size(136, 20)
        Me.txtConnectingTimeout.TabIndex = 5
        '
        'chkAutoReconnect
        '
        Me.chkAutoReconnect.AutoSize = True
        Me.chkAutoReconnect.Location = New System.Drawing.Point(23, 20)
        Me.chkAutoReconnect.Name = "chkAutoReconnect"
        Me.chkAutoReconnect.Size = New System.Drawing.Size(197, 17)
        Me.chkAutoReconnect.TabIndex = 12
        Me.chkAutoReconnect.Text = "Automatically reestablish connection"
        Me.chkAutoReconnect.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(23, 46)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Max. reconnection tries:"
        '
        'txtMaxReconnectionTries
        '
        Me.txtMaxReconnectionTries.Location = New System.Drawing.Point(142, 44)
        Me.txtMaxReconnectionTries.Name = "txtMaxReconnectionTries"
        Me.txtMaxReconnectionTries.Size = New System.Drawing.Size(36, 20)
        Me.txtMaxReconnectionTries.TabIndex = 14
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtMaxReconnectionTries)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.chkAutoReconnect)
        Me.GroupBox1.Location = New System.Drawing.Point(23, 305)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(239, 80)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatically Reconnect Lost Connection"
        '
        'txtMinSignalStrength
        '
        Me.txtMinSignalStrength.Location = New System.Drawing.Point(127, 113)
        Me.txtMinSignalStrength.Name = "txtMinSignalStrength"
        Me.txtMinSignalStrength.Size = New System.Drawing.Size(36, 20)
        Me.txtMinSignalStrength.TabIndex = 18
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(27, 115)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(101, 13)
        Me.Label6.TabIndex = 17
        Me.Label6.Text = "Min. signal strength:"
        '
        'chkDetailedLogging
        '
        Me.chkDetailedLogging.AutoSize = True
        Me.chkDetailedLogging.Location = New System.Drawing.Point(47, 210)
        Me.chkDetailedLogging.Name = "chkDetailedLogging"
        Me.chkDetailedLogging.Size = New System.Drawing.Size(136, 17)
        Me.chkDetailedLogging.TabIndex = 19
        Me.chkDetailedLogging.Text = "Enable detailed logging"
        Me.chkDetailedLogging.UseVisualStyleBackColor = True
        '
        'chkLogSatSignalStrength
        '
        Me.chkLogSatSignalStrength.AutoSize = True
        Me.chkLogSatSignalStrength.Location = New System.Drawing.Point(47, 231)
        Me.chkLogSatSignalStrength.Name = "chkLogSatSignalStrength"
        Me.chkLogSatSignalStrength.Size = New System.Drawing.Size(208, 17)
        Me.chkLogSatSignalStrength.TabIndex = 20
        Me.chkLogSatSignalStrength.Text = "Log changes in satellite signal strength"
        Me.chkLogSatSignalStrength.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(28, 143)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 13)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Port for connection:"
        '
        'txtPortNumber
        '
        Me.txtPortNumber.Location = New System.Drawing.Point(127, 141)
        Me.txtPortNumber.Name = "txtPortNumber"
        Me.txtPortNumber.Size = New System.Drawing.Size(39, 20)
        Me.txtPortNumber.TabIndex = 22
        '
        'TelnetIridiumGoSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(287, 444)
        Me.Controls.Add(Me.txtPortNumber)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.chkLogSatSignalStrength)
        Me.Controls.Add(Me.chkDetailedLogging)
        Me.Controls.Add(Me.txtMinSignalStrength)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtConnectingTimeout)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnSetDefaultValues)
        Me.Controls.Add(Me.txtPhoneNumber)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "TelnetIridiumGoSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Iridium GO Setup"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPhoneNumber As System.Windows.Forms.TextBox
    Friend WithEvents btnSetDefaultValues As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtConnectingTimeout As System.Windows.Forms.TextBox
    Friend WithEvents chkAutoReconnect As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtMaxReconnectionTries As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtMinSignalStrength As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkDetailedLogging As System.Windows.Forms.CheckBox
    Friend WithEvents chkLogSatSignalStrength As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtPortNumber As System.Windows.Forms.TextBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAddPollingSession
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAddPollingSession))
		Me.Label1 = New System.Windows.Forms.Label()
		Me.cmbSessionType = New System.Windows.Forms.ComboBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.cmbInterval = New System.Windows.Forms.ComboBox()
		Me.btnSave = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.cmbCallsign = New System.Windows.Forms.ComboBox()
		Me.cmbFrequency = New System.Windows.Forms.ComboBox()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(19, 34)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(70, 13)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Session type:"
		'
		'cmbSessionType
		'
		Me.cmbSessionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbSessionType.FormattingEnabled = True
		Me.cmbSessionType.Items.AddRange(New Object() {"Tortatra CMS", "Radio-only"})
		Me.cmbSessionType.Location = New System.Drawing.Point(91, 30)
		Me.cmbSessionType.Name = "cmbSessionType"
		Me.cmbSessionType.Size = New System.Drawing.Size(102, 21)
		Me.cmbSessionType.TabIndex = 1
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(43, 66)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(46, 13)
		Me.Label2.TabIndex = 2
		Me.Label2.Text = "Callsign:"
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(29, 99)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(60, 13)
		Me.Label3.TabIndex = 4
		Me.Label3.Text = "Frequency:"
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(47, 132)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(42, 13)
		Me.Label4.TabIndex = 6
		Me.Label4.Text = "Interval"
		'
		'cmbInterval
		'
		Me.cmbInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbInterval.FormattingEnabled = True
		Me.cmbInterval.Items.AddRange(New Object() {"Disabled", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "3 Hours", "4 Hours", "5 Hours", "6 Hours", "7 Hours", "8 Hours", "12 Hours", "24 Hours"})
		Me.cmbInterval.Location = New System.Drawing.Point(91, 129)
		Me.cmbInterval.Name = "cmbInterval"
		Me.cmbInterval.Size = New System.Drawing.Size(102, 21)
		Me.cmbInterval.TabIndex = 7
		'
		'btnSave
		'
		Me.btnSave.Location = New System.Drawing.Point(31, 183)
		Me.btnSave.Name = "btnSave"
		Me.btnSave.Size = New System.Drawing.Size(76, 24)
		Me.btnSave.TabIndex = 8
		Me.btnSave.Text = "Save"
		Me.btnSave.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.Location = New System.Drawing.Point(118, 183)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(76, 24)
		Me.btnCancel.TabIndex = 9
		Me.btnCancel.Text = "Cancel"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'cmbCallsign
		'
		Me.cmbCallsign.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbCallsign.FormattingEnabled = True
		Me.cmbCallsign.Location = New System.Drawing.Point(91, 63)
		Me.cmbCallsign.Name = "cmbCallsign"
		Me.cmbCallsign.Size = New System.Drawing.Size(102, 21)
		Me.cmbCallsign.TabIndex = 10
		'
		'cmbFrequency
		'
		Me.cmbFrequency.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbFrequency.FormattingEnabled = True
		Me.cmbFrequency.Location = New System.Drawing.Point(91, 96)
		Me.cmbFrequency.Name = "cmbFrequency"
		Me.cmbFrequency.Size = New System.Drawing.Size(102, 21)
		Me.cmbFrequency.TabIndex = 11
		'
		'DialogAddPollingSession
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(224, 228)
		Me.Controls.Add(Me.cmbFrequency)
		Me.Controls.Add(Me.cmbCallsign)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnSave)
		Me.Controls.Add(Me.cmbInterval)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.cmbSessionType)
		Me.Controls.Add(Me.Label1)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.Name = "DialogAddPollingSession"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Polling session"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Friend WithEvents Label1 As Label
	Friend WithEvents cmbSessionType As ComboBox
	Friend WithEvents Label2 As Label
	Friend WithEvents Label3 As Label
	Friend WithEvents Label4 As Label
	Friend WithEvents cmbInterval As ComboBox
	Friend WithEvents btnSave As Button
	Friend WithEvents btnCancel As Button
	Friend WithEvents cmbCallsign As ComboBox
	Friend WithEvents cmbFrequency As ComboBox
End Class

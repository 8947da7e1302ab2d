<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAddTelnetStation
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAddTelnetStation))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtIPaddress = New System.Windows.Forms.TextBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtPasswordComment = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkBackgroundP2PSendOutgoing = New System.Windows.Forms.CheckBox()
        Me.cmbBackgroundP2PTime = New System.Windows.Forms.ComboBox()
        Me.cmbCallsign = New System.Windows.Forms.ComboBox()
        Me.btnUpdateMeshNodes = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(46, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(23, 81)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "IP Address:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(17, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(67, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Port number:"
        '
        'txtIPaddress
        '
        Me.txtIPaddress.Location = New System.Drawing.Point(86, 79)
        Me.txtIPaddress.Name = "txtIPaddress"
        Me.txtIPaddress.Size = New System.Drawing.Size(404, 20)
        Me.txtIPaddress.TabIndex = 4
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(86, 107)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(404, 20)
        Me.txtPort.TabIndex = 5
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(152, 294)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(83, 25)
        Me.btnSave.TabIndex = 6
        Me.btnSave.TabStop = False
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(267, 294)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(83, 25)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(28, 53)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblPassword.TabIndex = 8
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(86, 51)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(404, 20)
        Me.txtPassword.TabIndex = 3
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtPasswordComment
        '
        Me.txtPasswordComment.AutoSize = True
        Me.txtPasswordComment.Location = New System.Drawing.Point(86, 136)
        Me.txtPasswordComment.Name = "txtPasswordComment"
        Me.txtPasswordComment.Size = New System.Drawing.Size(233, 13)
        Me.txtPasswordComment.TabIndex = 10
        Me.txtPasswordComment.Text = "(Leave password blank if not needed by station)"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.chkBackgroundP2PSendOutgoing)
        Me.GroupBox1.Controls.Add(Me.cmbBackgroundP2PTime)
        Me.GroupBox1.Location = New System.Drawing.Point(42, 163)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(427, 60)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatic Background Monitoring (session does not need to be open)"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(63, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Polling time:"
        '
        'chkBackgroundP2PSendOutgoing
        '
        Me.chkBackgroundP2PSendOutgoing.AutoSize = True
        Me.chkBackgroundP2PSendOutgoing.Location = New System.Drawing.Point(208, 25)
        Me.chkBackgroundP2PSendOutgoing.Name = "chkBackgroundP2PSendOutgoing"
        Me.chkBackgroundP2PSendOutgoing.Size = New System.Drawing.Size(162, 17)
        Me.chkBackgroundP2PSendOutgoing.TabIndex = 11
        Me.chkBackgroundP2PSendOutgoing.Text = "Send all messages in Outbox"
        Me.chkBackgroundP2PSendOutgoing.UseVisualStyleBackColor = True
        '
        'cmbBackgroundP2PTime
        '
        Me.cmbBackgroundP2PTime.FormattingEnabled = True
        Me.cmbBackgroundP2PTime.Items.AddRange(New Object() {"Disabled", "1 Minute", "2 Minutes", "5 Minutes", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "3 Hours", "4 Hours", "5 Hours", "6 Hours", "8 Hours", "12 Hours", "24 Hours"})
        Me.cmbBackgroundP2PTime.Location = New System.Drawing.Point(75, 22)
        Me.cmbBackgroundP2PTime.Name = "cmbBackgroundP2PTime"
        Me.cmbBackgroundP2PTime.Size = New System.Drawing.Size(121, 21)
        Me.cmbBackgroundP2PTime.TabIndex = 10
        '
        'cmbCallsign
        '
        Me.cmbCallsign.FormattingEnabled = True
        Me.cmbCallsign.Location = New System.Drawing.Point(86, 22)
        Me.cmbCallsign.Name = "cmbCallsign"
        Me.cmbCallsign.Size = New System.Drawing.Size(404, 21)
        Me.cmbCallsign.TabIndex = 2
        '
        'btnUpdateMeshNodes
        '
        Me.btnUpdateMeshNodes.Location = New System.Drawing.Point(162, 242)
        Me.btnUpdateMeshNodes.Name = "btnUpdateMeshNodes"
        Me.btnUpdateMeshNodes.Size = New System.Drawing.Size(178, 28)
        Me.btnUpdateMeshNodes.TabIndex = 15
        Me.btnUpdateMeshNodes.Text = "Update AREDN MESH Node List"
        Me.btnUpdateMeshNodes.UseVisualStyleBackColor = True
        '
        'DialogAddTelnetStation
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(502, 343)
        Me.Controls.Add(Me.btnUpdateMeshNodes)
        Me.Controls.Add(Me.cmbCallsign)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtPasswordComment)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.txtIPaddress)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogAddTelnetStation"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add LAN/MESH Station"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

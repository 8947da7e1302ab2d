<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RadioNetworkParameters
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RadioNetworkParameters))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnSelectMPS3 = New System.Windows.Forms.Button()
        Me.btnSelectMPS2 = New System.Windows.Forms.Button()
        Me.btnSelectMPS1 = New System.Windows.Forms.Button()
        Me.lblLastUpdateDate = New System.Windows.Forms.Label()
        Me.btnRegisterMPSviaInternet = New System.Windows.Forms.Button()
        Me.btnUpdateMPSbyRadio = New System.Windows.Forms.Button()
        Me.btnDisplayMPSList = New System.Windows.Forms.Button()
        Me.cmbMPS3 = New System.Windows.Forms.ComboBox()
        Me.cmbMPS2 = New System.Windows.Forms.ComboBox()
        Me.cmbMPS1 = New System.Windows.Forms.ComboBox()
        Me.btnUpdateMPSavailable = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPendingMPSemail = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtNotifyHours = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Location = New System.Drawing.Point(23, 13)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ShortcutsEnabled = False
        Me.TextBox1.Size = New System.Drawing.Size(399, 43)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.TabStop = False
        Me.TextBox1.Text = "Parameters specified on this screen control the flow of messages when they are be" & _
    "ing sent via radio-only forwarding."
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "MPS 1:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(42, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "MPS 2:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 83)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(42, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "MPS 3:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnSelectMPS3)
        Me.GroupBox1.Controls.Add(Me.btnSelectMPS2)
        Me.GroupBox1.Controls.Add(Me.btnSelectMPS1)
        Me.GroupBox1.Controls.Add(Me.lblLastUpdateDate)
        Me.GroupBox1.Controls.Add(Me.btnRegisterMPSviaInternet)
        Me.GroupBox1.Controls.Add(Me.btnUpdateMPSbyRadio)
        Me.GroupBox1.Controls.Add(Me.btnDisplayMPSList)
        Me.GroupBox1.Controls.Add(Me.cmbMPS3)
        Me.GroupBox1.Controls.Add(Me.cmbMPS2)
        Me.GroupBox1.Controls.Add(Me.cmbMPS1)
        Me.GroupBox1.Controls.Add(Me.btnUpdateMPSavailable)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(23, 69)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(399, 175)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Message Pickup Stations (MPS)"
        '
        'btnSelectMPS3
        '
        Me.btnSelectMPS3.Location = New System.Drawing.Point(174, 79)
        Me.btnSelectMPS3.Name = "btnSelectMPS3"
        Me.btnSelectMPS3.Size = New System.Drawing.Size(54, 21)
        Me.btnSelectMPS3.TabIndex = 19
        Me.btnSelectMPS3.Text = "Browse"
        Me.btnSelectMPS3.UseVisualStyleBackColor = True
        '
        'btnSelectMPS2
        '
        Me.btnSelectMPS2.Location = New System.Drawing.Point(174, 50)
        Me.btnSelectMPS2.Name = "btnSelectMPS2"
        Me.btnSelectMPS2.Size = New System.Drawing.Size(54, 21)
        Me.btnSelectMPS2.TabIndex = 18
        Me.btnSelectMPS2.Text = "Browse"
        Me.btnSelectMPS2.UseVisualStyleBackColor = True
        '
        'btnSelectMPS1
        '
        Me.btnSelectMPS1.Location = New System.Drawing.Point(174, 25)
        Me.btnSelectMPS1.Name = "btnSelectMPS1"
        Me.btnSelectMPS1.Size = New System.Drawing.Size(54, 21)
        Me.btnSelectMPS1.TabIndex = 17
        Me.btnSelectMPS1.Text = "Browse"
        Me.btnSelectMPS1.UseVisualStyleBackColor = True
        '
        'lblLastUpdateDate
        '
        Me.lblLastUpdateDate.AutoSize = True
        Me.lblLastUpdateDate.Location = New System.Drawing.Point(19, 151)
        Me.lblLastUpdateDate.Name = "lblLastUpdateDate"
        Me.lblLastUpdateDate.Size = New System.Drawing.Size(65, 13)
        Me.lblLastUpdateDate.TabIndex = 16
        Me.lblLastUpdateDate.Text = "(last update)"
        '
        'btnRegisterMPSviaInternet
        '
        Me.btnRegisterMPSviaInternet.Location = New System.Drawing.Point(19, 106)
        Me.btnRegisterMPSviaInternet.Name = "btnRegisterMPSviaInternet"
        Me.btnRegisterMPSviaInternet.Size = New System.Drawing.Size(141, 36)
        Me.btnRegisterMPSviaInternet.TabIndex = 15
        Me.btnRegisterMPSviaInternet.Text = "Register MPS via Internet"
        Me.btnRegisterMPSviaInternet.UseVisualStyleBackColor = True
        '
        'btnUpdateMPSbyRadio
        '
        Me.btnUpdateMPSbyRadio.Location = New System.Drawing.Point(244, 106)
        Me.btnUpdateMPSbyRadio.Name = "btnUpdateMPSbyRadio"
        Me.btnUpdateMPSbyRadio.Size = New System.Drawing.Size(129, 36)
        Me.btnUpdateMPSbyRadio.TabIndex = 14
        Me.btnUpdateMPSbyRadio.Text = "Queue radio message to register my MPS"
        Me.btnUpdateMPSbyRadio.UseVisualStyleBackColor = True
        '
        'btnDisplayMPSList
        '
        Me.btnDisplayMPSList.Location = New System.Drawing.Point(244, 63)
        Me.btnDisplayMPSList.Name = "btnDisplayMPSList"
        Me.btnDisplayMPSList.Size = New System.Drawing.Size(129, 36)
        Me.btnDisplayMPSList.TabIndex = 13
        Me.btnDisplayMPSList.Text = "Display list of SOLRITRA available as MPS"
        Me.btnDisplayMPSList.UseVisualStyleBackColor = True
        '
        'cmbMPS3
        '
        Me.cmbMPS3.FormattingEnabled = True
        Me.cmbMPS3.Location = New System.Drawing.Point(69, 79)
        Me.cmbMPS3.Name = "cmbMPS3"
        Me.cmbMPS3.Size = New System.Drawing.Size(91, 21)
        Me.cmbMPS3.TabIndex = 11
        '
        'cmbMPS2
        '
        Me.cmbMPS2.FormattingEnabled = True
        Me.cmbMPS2.Location = New System.Drawing.Point(69, 50)
        Me.cmbMPS2.Name = "cmbMPS2"
        Me.cmbMPS2.Size = New System.Drawing.Size(91, 21)
        Me.cmbMPS2.TabIndex = 10
        '
        'cmbMPS1
        '
        Me.cmbMPS1.FormattingEnabled = True
        Me.cmbMPS1.Location = New System.Drawing.Point(69, 25)
        Me.cmbMPS1.Name = "cmbMPS1"
        Me.cmbMPS1.Size = New System.Drawing.Size(91, 21)
        Me.cmbMPS1.TabIndex = 9
        '
        'btnUpdateMPSavailable
        '
        Me.btnUpdateMPSavailable.Location = New System.Drawing.Point(244, 20)
        Me.btnUpdateMPSavailable.Name = "btnUpdateMPSavailable"
        Me.btnUpdateMPSavailable.Size = New System.Drawing.Size(129, 36)
        Me.btnUpdateMPSavailable.TabIndex = 8
        Me.btnUpdateMPSavailable.Text = "Update list of SOLRITRA available as MPS"
        Me.btnUpdateMPSavailable.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 81)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(252, 13)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "(Separate multiple e-mail addresses with semicolons)"
        '
        'txtPendingMPSemail
        '
        Me.txtPendingMPSemail.Location = New System.Drawing.Point(16, 58)
        Me.txtPendingMPSemail.Name = "txtPendingMPSemail"
        Me.txtPendingMPSemail.Size = New System.Drawing.Size(343, 20)
        Me.txtPendingMPSemail.TabIndex = 19
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(16, 38)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(313, 13)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "radio-only or post office messages being held on an SOLRITRA for you."
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(328, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Send e-mail notifications to these addresses when there are pending"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(85, 428)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(102, 30)
        Me.btnSave.TabIndex = 8
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(258, 428)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(102, 30)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tmrStart
        '
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(16, 103)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(244, 13)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Hours pending before notification message is sent:"
        '
        'txtNotifyHours
        '
        Me.txtNotifyHours.Location = New System.Drawing.Point(261, 101)
        Me.txtNotifyHours.Name = "txtNotifyHours"
        Me.txtNotifyHours.Size = New System.Drawing.Size(41, 20)
        Me.txtNotifyHours.TabIndex = 22
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtNotifyHours)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtPendingMPSemail)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(23, 259)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(399, 135)
        Me.GroupBox2.TabIndex = 23
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "E-mail notification of pending radio-only and post office messages on an SOLRITRA"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label8.Location = New System.Drawing.Point(31, 404)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(383, 13)
        Me.Label8.TabIndex = 24
        Me.Label8.Text = "(It may take up to 24 hours for updates to be received by all SOLRITRA)"
        '
        'RadioNetworkParameters
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(450, 472)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TextBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RadioNetworkParameters"
        Me.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Hybrid Network Parameters"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUpdateMPSavailable As System.Windows.Forms.Button
    Friend WithEvents cmbMPS3 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMPS2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMPS1 As System.Windows.Forms.ComboBox
    Friend WithEvents tmrStart As System.Windows.Forms.Timer
    Friend WithEvents btnDisplayMPSList As System.Windows.Forms.Button
    Friend WithEvents btnUpdateMPSbyRadio As System.Windows.Forms.Button
    Friend WithEvents btnRegisterMPSviaInternet As System.Windows.Forms.Button
    Friend WithEvents lblLastUpdateDate As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPendingMPSemail As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtNotifyHours As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSelectMPS3 As System.Windows.Forms.Button
    Friend WithEvents btnSelectMPS2 As System.Windows.Forms.Button
    Friend WithEvents btnSelectMPS1 As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
End Class

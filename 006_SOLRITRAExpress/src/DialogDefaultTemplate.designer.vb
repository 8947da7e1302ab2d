<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogDefaultTemplate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogDefaultTemplate))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDefaultTemplate = New System.Windows.Forms.TextBox()
        Me.chkEnableDefaultTemplate = New System.Windows.Forms.CheckBox()
        Me.btnSelectDefaultTemplate = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSeqNum = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtSeqNumDigits = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(240, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Set the default template to be used for messages."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(390, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "You can override the default by clicking ""Select Template"" in the message editor." &
    ""
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 73)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(122, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Current default template:"
        '
        'txtDefaultTemplate
        '
        Me.txtDefaultTemplate.Location = New System.Drawing.Point(141, 71)
        Me.txtDefaultTemplate.Name = "txtDefaultTemplate"
        Me.txtDefaultTemplate.Size = New System.Drawing.Size(332, 20)
        Me.txtDefaultTemplate.TabIndex = 3
        '
        'chkEnableDefaultTemplate
        '
        Me.chkEnableDefaultTemplate.AutoSize = True
        Me.chkEnableDefaultTemplate.Location = New System.Drawing.Point(18, 141)
        Me.chkEnableDefaultTemplate.Name = "chkEnableDefaultTemplate"
        Me.chkEnableDefaultTemplate.Size = New System.Drawing.Size(155, 17)
        Me.chkEnableDefaultTemplate.TabIndex = 4
        Me.chkEnableDefaultTemplate.Text = "Enable the default template"
        Me.chkEnableDefaultTemplate.UseVisualStyleBackColor = True
        '
        'btnSelectDefaultTemplate
        '
        Me.btnSelectDefaultTemplate.Location = New System.Drawing.Point(141, 97)
        Me.btnSelectDefaultTemplate.Name = "btnSelectDefaultTemplate"
        Me.btnSelectDefaultTemplate.Size = New System.Drawing.Size(160, 29)
        Me.btnSelectDefaultTemplate.TabIndex = 5
        Me.btnSelectDefaultTemplate.Text = "Select the default template"
        Me.btnSelectDefaultTemplate.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(143, 329)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(109, 26)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "Save"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(267, 329)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(109, 26)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnSelectDefaultTemplate)
        Me.GroupBox1.Controls.Add(Me.chkEnableDefaultTemplate)
        Me.GroupBox1.Controls.Add(Me.txtDefaultTemplate)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(17, 121)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(490, 183)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Default Message Template"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(22, 27)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Sequence number:"
        '
        'txtSeqNum
        '
        Me.txtSeqNum.Location = New System.Drawing.Point(119, 24)
        Me.txtSeqNum.Name = "txtSeqNum"
        Me.txtSeqNum.Size = New System.Drawing.Size(56, 20)
        Me.txtSeqNum.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(22, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(328, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Use the <seqnum> tag to insert the sequence number in a message."
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtSeqNumDigits)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtSeqNum)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Location = New System.Drawing.Point(17, 18)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(489, 84)
        Me.GroupBox2.TabIndex = 12
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Sequence Number"
        '
        'txtSeqNumDigits
        '
        Me.txtSeqNumDigits.Location = New System.Drawing.Point(314, 24)
        Me.txtSeqNumDigits.Name = "txtSeqNumDigits"
        Me.txtSeqNumDigits.Size = New System.Drawing.Size(56, 20)
        Me.txtSeqNumDigits.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(227, 27)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(86, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Number of digits:"
        '
        'DialogDefaultTemplate
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(519, 381)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnClose)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogDefaultTemplate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Template Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtDefaultTemplate As TextBox
    Friend WithEvents chkEnableDefaultTemplate As CheckBox
    Friend WithEvents btnSelectDefaultTemplate As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtSeqNum As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents txtSeqNumDigits As TextBox
    Friend WithEvents Label6 As Label
End Class

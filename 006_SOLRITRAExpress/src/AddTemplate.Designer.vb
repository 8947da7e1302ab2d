<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddTemplate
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
        Me.lblTemplateName = New System.Windows.Forms.Label()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.rbLocalTemplate = New System.Windows.Forms.RadioButton()
        Me.rbGlobalTemplate = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnCreate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTemplateName
        '
        Me.lblTemplateName.AutoSize = True
        Me.lblTemplateName.Location = New System.Drawing.Point(14, 24)
        Me.lblTemplateName.Name = "lblTemplateName"
        Me.lblTemplateName.Size = New System.Drawing.Size(83, 13)
        Me.lblTemplateName.TabIndex = 0
        Me.lblTemplateName.Text = "Template name:"
        Me.lblTemplateName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(101, 22)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(296, 20)
        Me.txtFileName.TabIndex = 1
        '
        'rbLocalTemplate
        '
        Me.rbLocalTemplate.AutoSize = True
        Me.rbLocalTemplate.Location = New System.Drawing.Point(24, 21)
        Me.rbLocalTemplate.Name = "rbLocalTemplate"
        Me.rbLocalTemplate.Size = New System.Drawing.Size(212, 17)
        Me.rbLocalTemplate.TabIndex = 2
        Me.rbLocalTemplate.TabStop = True
        Me.rbLocalTemplate.Text = "Private -- Associate with current callsign"
        Me.rbLocalTemplate.UseVisualStyleBackColor = True
        '
        'rbGlobalTemplate
        '
        Me.rbGlobalTemplate.AutoSize = True
        Me.rbGlobalTemplate.Location = New System.Drawing.Point(24, 47)
        Me.rbGlobalTemplate.Name = "rbGlobalTemplate"
        Me.rbGlobalTemplate.Size = New System.Drawing.Size(178, 17)
        Me.rbGlobalTemplate.TabIndex = 3
        Me.rbGlobalTemplate.TabStop = True
        Me.rbGlobalTemplate.Text = "Global -- Available to all callsigns"
        Me.rbGlobalTemplate.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbGlobalTemplate)
        Me.GroupBox1.Controls.Add(Me.rbLocalTemplate)
        Me.GroupBox1.Location = New System.Drawing.Point(80, 75)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(252, 78)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select Private or Global"
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(94, 175)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(86, 28)
        Me.btnCreate.TabIndex = 5
        Me.btnCreate.Text = "Create"
        Me.btnCreate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(232, 175)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(86, 28)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'AddTemplate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(413, 230)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtFileName)
        Me.Controls.Add(Me.lblTemplateName)
        Me.Name = "AddTemplate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add New Template"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTemplateName As System.Windows.Forms.Label
    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents rbLocalTemplate As System.Windows.Forms.RadioButton
    Friend WithEvents rbGlobalTemplate As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class

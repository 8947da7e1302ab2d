<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogArchiveMessages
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogArchiveMessages))
        Me.dtpNewDate = New System.Windows.Forms.DateTimePicker()
        Me.chkIncludeDeleted = New System.Windows.Forms.CheckBox()
        Me.btnArchive = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkDeleteAfterArchive = New System.Windows.Forms.CheckBox()
        Me.chkLimitNew = New System.Windows.Forms.CheckBox()
        Me.chkLimitOld = New System.Windows.Forms.CheckBox()
        Me.dtpOldDate = New System.Windows.Forms.DateTimePicker()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'dtpNewDate
        '
        Me.dtpNewDate.Location = New System.Drawing.Point(201, 48)
        Me.dtpNewDate.Name = "dtpNewDate"
        Me.dtpNewDate.Size = New System.Drawing.Size(198, 20)
        Me.dtpNewDate.TabIndex = 1
        '
        'chkIncludeDeleted
        '
        Me.chkIncludeDeleted.AutoSize = True
        Me.chkIncludeDeleted.Location = New System.Drawing.Point(29, 21)
        Me.chkIncludeDeleted.Name = "chkIncludeDeleted"
        Me.chkIncludeDeleted.Size = New System.Drawing.Size(219, 17)
        Me.chkIncludeDeleted.TabIndex = 2
        Me.chkIncludeDeleted.Text = "Include messages in Deleted Items folder"
        Me.chkIncludeDeleted.UseVisualStyleBackColor = True
        '
        'btnArchive
        '
        Me.btnArchive.Location = New System.Drawing.Point(107, 219)
        Me.btnArchive.Name = "btnArchive"
        Me.btnArchive.Size = New System.Drawing.Size(94, 27)
        Me.btnArchive.TabIndex = 3
        Me.btnArchive.Text = "Archive"
        Me.btnArchive.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(265, 219)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(94, 27)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkDeleteAfterArchive
        '
        Me.chkDeleteAfterArchive.AutoSize = True
        Me.chkDeleteAfterArchive.Location = New System.Drawing.Point(29, 42)
        Me.chkDeleteAfterArchive.Name = "chkDeleteAfterArchive"
        Me.chkDeleteAfterArchive.Size = New System.Drawing.Size(307, 17)
        Me.chkDeleteAfterArchive.TabIndex = 5
        Me.chkDeleteAfterArchive.Text = "Delete archived messages after successfully archiving them"
        Me.chkDeleteAfterArchive.UseVisualStyleBackColor = True
        '
        'chkLimitNew
        '
        Me.chkLimitNew.AutoSize = True
        Me.chkLimitNew.Location = New System.Drawing.Point(29, 49)
        Me.chkLimitNew.Name = "chkLimitNew"
        Me.chkLimitNew.Size = New System.Drawing.Size(171, 17)
        Me.chkLimitNew.TabIndex = 6
        Me.chkLimitNew.Text = "Archive messages newer than:"
        Me.chkLimitNew.UseVisualStyleBackColor = True
        '
        'chkLimitOld
        '
        Me.chkLimitOld.AutoSize = True
        Me.chkLimitOld.Location = New System.Drawing.Point(29, 21)
        Me.chkLimitOld.Name = "chkLimitOld"
        Me.chkLimitOld.Size = New System.Drawing.Size(165, 17)
        Me.chkLimitOld.TabIndex = 7
        Me.chkLimitOld.Text = "Archive messages older than:"
        Me.chkLimitOld.UseVisualStyleBackColor = True
        '
        'dtpOldDate
        '
        Me.dtpOldDate.Location = New System.Drawing.Point(201, 20)
        Me.dtpOldDate.Name = "dtpOldDate"
        Me.dtpOldDate.Size = New System.Drawing.Size(198, 20)
        Me.dtpOldDate.TabIndex = 8
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.dtpOldDate)
        Me.GroupBox1.Controls.Add(Me.chkLimitOld)
        Me.GroupBox1.Controls.Add(Me.chkLimitNew)
        Me.GroupBox1.Controls.Add(Me.dtpNewDate)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(430, 79)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Message Selection Date Range"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkDeleteAfterArchive)
        Me.GroupBox2.Controls.Add(Me.chkIncludeDeleted)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 112)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(430, 71)
        Me.GroupBox2.TabIndex = 10
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Archive Options"
        '
        'DialogArchiveMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(466, 271)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnArchive)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogArchiveMessages"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Archive Messages"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dtpNewDate As DateTimePicker
    Friend WithEvents chkIncludeDeleted As CheckBox
    Friend WithEvents btnArchive As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents chkDeleteAfterArchive As CheckBox
    Friend WithEvents chkLimitNew As CheckBox
    Friend WithEvents chkLimitOld As CheckBox
    Friend WithEvents dtpOldDate As DateTimePicker
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
End Class

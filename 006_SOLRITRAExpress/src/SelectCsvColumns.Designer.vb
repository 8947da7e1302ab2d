<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectCsvColumns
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectCsvColumns))
        Me.cmbContactColumnName = New System.Windows.Forms.ComboBox()
        Me.EmailGroup = New System.Windows.Forms.GroupBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.cmbNameColumnName = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmbNotesColumnName = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmbServerColumnName = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.EmailGroup.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbContactColumnName
        '
        Me.cmbContactColumnName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbContactColumnName.FormattingEnabled = True
        Me.cmbContactColumnName.Location = New System.Drawing.Point(21, 23)
        Me.cmbContactColumnName.Name = "cmbContactColumnName"
        Me.cmbContactColumnName.Size = New System.Drawing.Size(258, 21)
        Me.cmbContactColumnName.TabIndex = 0
        '
        'EmailGroup
        '
        Me.EmailGroup.Controls.Add(Me.cmbContactColumnName)
        Me.EmailGroup.Location = New System.Drawing.Point(37, 105)
        Me.EmailGroup.Name = "EmailGroup"
        Me.EmailGroup.Size = New System.Drawing.Size(301, 59)
        Me.EmailGroup.TabIndex = 1
        Me.EmailGroup.TabStop = False
        Me.EmailGroup.Text = "Select column with e-mail addresses (or callsign)"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(201, 358)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(63, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnNext
        '
        Me.btnNext.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnNext.Location = New System.Drawing.Point(275, 358)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(63, 23)
        Me.btnNext.TabIndex = 4
        Me.btnNext.Text = "Next >"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'btnBack
        '
        Me.btnBack.DialogResult = System.Windows.Forms.DialogResult.Retry
        Me.btnBack.Location = New System.Drawing.Point(127, 358)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(63, 23)
        Me.btnBack.TabIndex = 5
        Me.btnBack.Text = "< Back"
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'cmbNameColumnName
        '
        Me.cmbNameColumnName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNameColumnName.FormattingEnabled = True
        Me.cmbNameColumnName.Location = New System.Drawing.Point(21, 22)
        Me.cmbNameColumnName.Name = "cmbNameColumnName"
        Me.cmbNameColumnName.Size = New System.Drawing.Size(258, 21)
        Me.cmbNameColumnName.TabIndex = 6
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbNameColumnName)
        Me.GroupBox1.Location = New System.Drawing.Point(37, 19)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(301, 59)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select column with contact name"
        '
        'cmbNotesColumnName
        '
        Me.cmbNotesColumnName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNotesColumnName.FormattingEnabled = True
        Me.cmbNotesColumnName.Location = New System.Drawing.Point(22, 23)
        Me.cmbNotesColumnName.Name = "cmbNotesColumnName"
        Me.cmbNotesColumnName.Size = New System.Drawing.Size(258, 21)
        Me.cmbNotesColumnName.TabIndex = 8
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbNotesColumnName)
        Me.GroupBox2.Location = New System.Drawing.Point(37, 180)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(301, 59)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select column with notes"
        '
        'cmbServerColumnName
        '
        Me.cmbServerColumnName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbServerColumnName.FormattingEnabled = True
        Me.cmbServerColumnName.Location = New System.Drawing.Point(22, 24)
        Me.cmbServerColumnName.Name = "cmbServerColumnName"
        Me.cmbServerColumnName.Size = New System.Drawing.Size(258, 21)
        Me.cmbServerColumnName.TabIndex = 10
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmbServerColumnName)
        Me.GroupBox3.Location = New System.Drawing.Point(37, 262)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(301, 59)
        Me.GroupBox3.TabIndex = 11
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Select column with mail server"
        '
        'SelectCsvColumns
        '
        Me.AcceptButton = Me.btnNext
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(367, 402)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.EmailGroup)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SelectCsvColumns"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select CSV columns"
        Me.EmailGroup.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmbContactColumnName As System.Windows.Forms.ComboBox
    Friend WithEvents EmailGroup As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents cmbNameColumnName As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbNotesColumnName As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbServerColumnName As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetColors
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetColors))
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbForeColorText = New System.Windows.Forms.ComboBox()
        Me.cmbBackColorText = New System.Windows.Forms.ComboBox()
        Me.cmbBackColorLists = New System.Windows.Forms.ComboBox()
        Me.cmbForeColorLists = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(57, 231)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(82, 27)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(180, 231)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(82, 27)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(48, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(57, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Text color:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(94, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Background color:"
        '
        'cmbForeColorText
        '
        Me.cmbForeColorText.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbForeColorText.FormattingEnabled = True
        Me.cmbForeColorText.Location = New System.Drawing.Point(106, 19)
        Me.cmbForeColorText.Name = "cmbForeColorText"
        Me.cmbForeColorText.Size = New System.Drawing.Size(121, 21)
        Me.cmbForeColorText.TabIndex = 7
        '
        'cmbBackColorText
        '
        Me.cmbBackColorText.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBackColorText.FormattingEnabled = True
        Me.cmbBackColorText.Location = New System.Drawing.Point(106, 50)
        Me.cmbBackColorText.Name = "cmbBackColorText"
        Me.cmbBackColorText.Size = New System.Drawing.Size(121, 21)
        Me.cmbBackColorText.TabIndex = 8
        '
        'cmbBackColorLists
        '
        Me.cmbBackColorLists.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBackColorLists.FormattingEnabled = True
        Me.cmbBackColorLists.Location = New System.Drawing.Point(106, 51)
        Me.cmbBackColorLists.Name = "cmbBackColorLists"
        Me.cmbBackColorLists.Size = New System.Drawing.Size(121, 21)
        Me.cmbBackColorLists.TabIndex = 12
        '
        'cmbForeColorLists
        '
        Me.cmbForeColorLists.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbForeColorLists.FormattingEnabled = True
        Me.cmbForeColorLists.Location = New System.Drawing.Point(106, 19)
        Me.cmbForeColorLists.Name = "cmbForeColorLists"
        Me.cmbForeColorLists.Size = New System.Drawing.Size(121, 21)
        Me.cmbForeColorLists.TabIndex = 11
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 55)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(94, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Background color:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(48, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(57, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Text color:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbBackColorText)
        Me.GroupBox1.Controls.Add(Me.cmbForeColorText)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(34, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(258, 90)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Colors for Text Fields"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbBackColorLists)
        Me.GroupBox2.Controls.Add(Me.cmbForeColorLists)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Location = New System.Drawing.Point(34, 114)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(258, 90)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Colors for Lists"
        '
        'SetColors
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(330, 282)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "SetColors"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Set Color Theme"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbForeColorText As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBackColorText As System.Windows.Forms.ComboBox
    Friend WithEvents cmbBackColorLists As System.Windows.Forms.ComboBox
    Friend WithEvents cmbForeColorLists As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
End Class

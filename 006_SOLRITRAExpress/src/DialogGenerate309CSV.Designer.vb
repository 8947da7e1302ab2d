<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogGenerate309CSV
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogGenerate309CSV))
        Me.txtCSVFile = New System.Windows.Forms.TextBox()
        Me.btnFileBrowse = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnGenerateFile = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.rboDelimComma = New System.Windows.Forms.RadioButton()
        Me.rboDelimTab = New System.Windows.Forms.RadioButton()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cblColumns = New System.Windows.Forms.CheckedListBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtCSVFile
        '
        Me.txtCSVFile.Location = New System.Drawing.Point(21, 20)
        Me.txtCSVFile.Name = "txtCSVFile"
        Me.txtCSVFile.Size = New System.Drawing.Size(296, 20)
        Me.txtCSVFile.TabIndex = 6
        '
        'btnFileBrowse
        '
        Me.btnFileBrowse.Location = New System.Drawing.Point(325, 20)
        Me.btnFileBrowse.Name = "btnFileBrowse"
        Me.btnFileBrowse.Size = New System.Drawing.Size(75, 20)
        Me.btnFileBrowse.TabIndex = 7
        Me.btnFileBrowse.Text = "Browse"
        Me.btnFileBrowse.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnFileBrowse)
        Me.GroupBox2.Controls.Add(Me.txtCSVFile)
        Me.GroupBox2.Location = New System.Drawing.Point(19, 321)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(419, 58)
        Me.GroupBox2.TabIndex = 8
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "CSV Output File"
        '
        'btnGenerateFile
        '
        Me.btnGenerateFile.Location = New System.Drawing.Point(63, 405)
        Me.btnGenerateFile.Name = "btnGenerateFile"
        Me.btnGenerateFile.Size = New System.Drawing.Size(109, 31)
        Me.btnGenerateFile.TabIndex = 9
        Me.btnGenerateFile.Text = "Generate CSV File"
        Me.btnGenerateFile.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(237, 405)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(109, 31)
        Me.btnExit.TabIndex = 10
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'rboDelimComma
        '
        Me.rboDelimComma.AutoSize = True
        Me.rboDelimComma.Location = New System.Drawing.Point(25, 18)
        Me.rboDelimComma.Name = "rboDelimComma"
        Me.rboDelimComma.Size = New System.Drawing.Size(60, 17)
        Me.rboDelimComma.TabIndex = 11
        Me.rboDelimComma.TabStop = True
        Me.rboDelimComma.Text = "Comma"
        Me.rboDelimComma.UseVisualStyleBackColor = True
        '
        'rboDelimTab
        '
        Me.rboDelimTab.AutoSize = True
        Me.rboDelimTab.Location = New System.Drawing.Point(91, 18)
        Me.rboDelimTab.Name = "rboDelimTab"
        Me.rboDelimTab.Size = New System.Drawing.Size(44, 17)
        Me.rboDelimTab.TabIndex = 12
        Me.rboDelimTab.TabStop = True
        Me.rboDelimTab.Text = "Tab"
        Me.rboDelimTab.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.rboDelimTab)
        Me.GroupBox3.Controls.Add(Me.rboDelimComma)
        Me.GroupBox3.Location = New System.Drawing.Point(252, 27)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(153, 43)
        Me.GroupBox3.TabIndex = 15
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Column Delimiter"
        '
        'cblColumns
        '
        Me.cblColumns.FormattingEnabled = True
        Me.cblColumns.Location = New System.Drawing.Point(21, 22)
        Me.cblColumns.Name = "cblColumns"
        Me.cblColumns.Size = New System.Drawing.Size(175, 244)
        Me.cblColumns.TabIndex = 16
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cblColumns)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 17)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(218, 281)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select Columns to include"
        '
        'DialogGenerate309CSV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(453, 450)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnGenerateFile)
        Me.Controls.Add(Me.GroupBox2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogGenerate309CSV"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Generate CSV File with Message Records"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtCSVFile As TextBox
    Friend WithEvents btnFileBrowse As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents btnGenerateFile As Button
    Friend WithEvents btnExit As Button
    Friend WithEvents rboDelimComma As RadioButton
    Friend WithEvents rboDelimTab As RadioButton
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents cblColumns As CheckedListBox
    Friend WithEvents GroupBox1 As GroupBox
End Class

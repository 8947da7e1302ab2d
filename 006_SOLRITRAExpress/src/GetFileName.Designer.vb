<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GetFileName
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GetFileName))
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.FileNameGroup = New System.Windows.Forms.GroupBox()
        Me.btnDelimTab = New System.Windows.Forms.RadioButton()
        Me.btnDelimSemicolon = New System.Windows.Forms.RadioButton()
        Me.btnDelimComma = New System.Windows.Forms.RadioButton()
        Me.DelimiterGroup = New System.Windows.Forms.GroupBox()
        Me.btnDelimAuto = New System.Windows.Forms.RadioButton()
        Me.btnFileTypeCSV = New System.Windows.Forms.RadioButton()
        Me.btnFileTypeSimple = New System.Windows.Forms.RadioButton()
        Me.FileTypeGroupBox = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.FileNameGroup.SuspendLayout()
        Me.DelimiterGroup.SuspendLayout()
        Me.FileTypeGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(18, 25)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(229, 20)
        Me.txtFileName.TabIndex = 0
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(264, 22)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(68, 26)
        Me.btnBrowse.TabIndex = 1
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(204, 301)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 24)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'FileNameGroup
        '
        Me.FileNameGroup.Controls.Add(Me.btnBrowse)
        Me.FileNameGroup.Controls.Add(Me.txtFileName)
        Me.FileNameGroup.Location = New System.Drawing.Point(18, 22)
        Me.FileNameGroup.Name = "FileNameGroup"
        Me.FileNameGroup.Size = New System.Drawing.Size(349, 62)
        Me.FileNameGroup.TabIndex = 4
        Me.FileNameGroup.TabStop = False
        Me.FileNameGroup.Text = "Name of file"
        '
        'btnDelimTab
        '
        Me.btnDelimTab.AutoSize = True
        Me.btnDelimTab.Location = New System.Drawing.Point(111, 22)
        Me.btnDelimTab.Name = "btnDelimTab"
        Me.btnDelimTab.Size = New System.Drawing.Size(44, 17)
        Me.btnDelimTab.TabIndex = 5
        Me.btnDelimTab.TabStop = True
        Me.btnDelimTab.Text = "Tab"
        Me.btnDelimTab.UseVisualStyleBackColor = True
        '
        'btnDelimSemicolon
        '
        Me.btnDelimSemicolon.AutoSize = True
        Me.btnDelimSemicolon.Location = New System.Drawing.Point(173, 22)
        Me.btnDelimSemicolon.Name = "btnDelimSemicolon"
        Me.btnDelimSemicolon.Size = New System.Drawing.Size(74, 17)
        Me.btnDelimSemicolon.TabIndex = 6
        Me.btnDelimSemicolon.TabStop = True
        Me.btnDelimSemicolon.Text = "Semicolon"
        Me.btnDelimSemicolon.UseVisualStyleBackColor = True
        '
        'btnDelimComma
        '
        Me.btnDelimComma.AutoSize = True
        Me.btnDelimComma.Location = New System.Drawing.Point(265, 22)
        Me.btnDelimComma.Name = "btnDelimComma"
        Me.btnDelimComma.Size = New System.Drawing.Size(60, 17)
        Me.btnDelimComma.TabIndex = 7
        Me.btnDelimComma.TabStop = True
        Me.btnDelimComma.Text = "Comma"
        Me.btnDelimComma.UseVisualStyleBackColor = True
        '
        'DelimiterGroup
        '
        Me.DelimiterGroup.Controls.Add(Me.btnDelimAuto)
        Me.DelimiterGroup.Controls.Add(Me.btnDelimComma)
        Me.DelimiterGroup.Controls.Add(Me.btnDelimSemicolon)
        Me.DelimiterGroup.Controls.Add(Me.btnDelimTab)
        Me.DelimiterGroup.Location = New System.Drawing.Point(18, 229)
        Me.DelimiterGroup.Name = "DelimiterGroup"
        Me.DelimiterGroup.Size = New System.Drawing.Size(349, 53)
        Me.DelimiterGroup.TabIndex = 8
        Me.DelimiterGroup.TabStop = False
        Me.DelimiterGroup.Text = "Delimiter character separating columns"
        '
        'btnDelimAuto
        '
        Me.btnDelimAuto.AutoSize = True
        Me.btnDelimAuto.Location = New System.Drawing.Point(16, 22)
        Me.btnDelimAuto.Name = "btnDelimAuto"
        Me.btnDelimAuto.Size = New System.Drawing.Size(78, 17)
        Me.btnDelimAuto.TabIndex = 8
        Me.btnDelimAuto.TabStop = True
        Me.btnDelimAuto.Text = "(Automatic)"
        Me.btnDelimAuto.UseVisualStyleBackColor = True
        '
        'btnFileTypeCSV
        '
        Me.btnFileTypeCSV.AutoSize = True
        Me.btnFileTypeCSV.Location = New System.Drawing.Point(16, 21)
        Me.btnFileTypeCSV.Name = "btnFileTypeCSV"
        Me.btnFileTypeCSV.Size = New System.Drawing.Size(269, 17)
        Me.btnFileTypeCSV.TabIndex = 9
        Me.btnFileTypeCSV.TabStop = True
        Me.btnFileTypeCSV.Text = "Standard CSV file with column names in the first row"
        Me.btnFileTypeCSV.UseVisualStyleBackColor = True
        '
        'btnFileTypeSimple
        '
        Me.btnFileTypeSimple.AutoSize = True
        Me.btnFileTypeSimple.Location = New System.Drawing.Point(16, 42)
        Me.btnFileTypeSimple.Name = "btnFileTypeSimple"
        Me.btnFileTypeSimple.Size = New System.Drawing.Size(303, 17)
        Me.btnFileTypeSimple.TabIndex = 10
        Me.btnFileTypeSimple.TabStop = True
        Me.btnFileTypeSimple.Text = "Simple text file with list of e-mail addresses and/or call signs"
        Me.btnFileTypeSimple.UseVisualStyleBackColor = True
        '
        'FileTypeGroupBox
        '
        Me.FileTypeGroupBox.Controls.Add(Me.Label2)
        Me.FileTypeGroupBox.Controls.Add(Me.Label1)
        Me.FileTypeGroupBox.Controls.Add(Me.btnFileTypeSimple)
        Me.FileTypeGroupBox.Controls.Add(Me.btnFileTypeCSV)
        Me.FileTypeGroupBox.Location = New System.Drawing.Point(18, 95)
        Me.FileTypeGroupBox.Name = "FileTypeGroupBox"
        Me.FileTypeGroupBox.Size = New System.Drawing.Size(349, 121)
        Me.FileTypeGroupBox.TabIndex = 11
        Me.FileTypeGroupBox.TabStop = False
        Me.FileTypeGroupBox.Text = "Format of file being imported"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 91)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(303, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "A simple text file has only one column with the e-mail addresses"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 72)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(213, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "A CSV file has column names in the first row"
        '
        'btnNext
        '
        Me.btnNext.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnNext.Location = New System.Drawing.Point(295, 301)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(72, 24)
        Me.btnNext.TabIndex = 12
        Me.btnNext.Text = "Next >"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'GetFileName
        '
        Me.AcceptButton = Me.btnNext
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(391, 348)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.FileTypeGroupBox)
        Me.Controls.Add(Me.DelimiterGroup)
        Me.Controls.Add(Me.FileNameGroup)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GetFileName"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Enter name of file to be imported"
        Me.FileNameGroup.ResumeLayout(False)
        Me.FileNameGroup.PerformLayout()
        Me.DelimiterGroup.ResumeLayout(False)
        Me.DelimiterGroup.PerformLayout()
        Me.FileTypeGroupBox.ResumeLayout(False)
        Me.FileTypeGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtFileName As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents FileNameGroup As System.Windows.Forms.GroupBox
    Friend WithEvents btnDelimTab As System.Windows.Forms.RadioButton
    Friend WithEvents btnDelimSemicolon As System.Windows.Forms.RadioButton
    Friend WithEvents btnDelimComma As System.Windows.Forms.RadioButton
    Friend WithEvents DelimiterGroup As System.Windows.Forms.GroupBox
    Friend WithEvents btnFileTypeCSV As System.Windows.Forms.RadioButton
    Friend WithEvents btnFileTypeSimple As System.Windows.Forms.RadioButton
    Friend WithEvents FileTypeGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnDelimAuto As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class

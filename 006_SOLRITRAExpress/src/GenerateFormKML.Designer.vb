<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GenerateFormKML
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GenerateFormKML))
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnGenerateFile = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnFileBrowse = New System.Windows.Forms.Button()
        Me.txtKMLFile = New System.Windows.Forms.TextBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.dtpEndTime = New System.Windows.Forms.DateTimePicker()
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitEndDate = New System.Windows.Forms.CheckBox()
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitStartDate = New System.Windows.Forms.CheckBox()
        Me.chkFormAutoKML = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkFilterKML = New System.Windows.Forms.CheckBox()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(243, 328)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(109, 31)
        Me.btnExit.TabIndex = 43
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnGenerateFile
        '
        Me.btnGenerateFile.Location = New System.Drawing.Point(69, 328)
        Me.btnGenerateFile.Name = "btnGenerateFile"
        Me.btnGenerateFile.Size = New System.Drawing.Size(109, 31)
        Me.btnGenerateFile.TabIndex = 42
        Me.btnGenerateFile.Text = "Generate KML File"
        Me.btnGenerateFile.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.btnFileBrowse)
        Me.GroupBox2.Controls.Add(Me.txtKMLFile)
        Me.GroupBox2.Location = New System.Drawing.Point(25, 232)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(419, 69)
        Me.GroupBox2.TabIndex = 41
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "KML Output File"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(21, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(122, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "(Should be .kml file type)"
        '
        'btnFileBrowse
        '
        Me.btnFileBrowse.Location = New System.Drawing.Point(325, 22)
        Me.btnFileBrowse.Name = "btnFileBrowse"
        Me.btnFileBrowse.Size = New System.Drawing.Size(75, 20)
        Me.btnFileBrowse.TabIndex = 7
        Me.btnFileBrowse.Text = "Browse"
        Me.btnFileBrowse.UseVisualStyleBackColor = True
        '
        'txtKMLFile
        '
        Me.txtKMLFile.Location = New System.Drawing.Point(21, 22)
        Me.txtKMLFile.Name = "txtKMLFile"
        Me.txtKMLFile.Size = New System.Drawing.Size(296, 20)
        Me.txtKMLFile.TabIndex = 6
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.dtpEndTime)
        Me.GroupBox5.Controls.Add(Me.dtpStartTime)
        Me.GroupBox5.Controls.Add(Me.lblEndTime)
        Me.GroupBox5.Controls.Add(Me.lblStartTime)
        Me.GroupBox5.Controls.Add(Me.dtpEndDate)
        Me.GroupBox5.Controls.Add(Me.chkLimitEndDate)
        Me.GroupBox5.Controls.Add(Me.dtpStartDate)
        Me.GroupBox5.Controls.Add(Me.chkLimitStartDate)
        Me.GroupBox5.Location = New System.Drawing.Point(27, 18)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(417, 75)
        Me.GroupBox5.TabIndex = 47
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Selection Date Range"
        '
        'dtpEndTime
        '
        Me.dtpEndTime.CustomFormat = "HH:mm"
        Me.dtpEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndTime.Location = New System.Drawing.Point(265, 43)
        Me.dtpEndTime.Name = "dtpEndTime"
        Me.dtpEndTime.ShowUpDown = True
        Me.dtpEndTime.Size = New System.Drawing.Size(54, 20)
        Me.dtpEndTime.TabIndex = 30
        '
        'dtpStartTime
        '
        Me.dtpStartTime.CustomFormat = "HH:mm"
        Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartTime.Location = New System.Drawing.Point(264, 19)
        Me.dtpStartTime.Name = "dtpStartTime"
        Me.dtpStartTime.ShowUpDown = True
        Me.dtpStartTime.Size = New System.Drawing.Size(54, 20)
        Me.dtpStartTime.TabIndex = 29
        '
        'lblEndTime
        '
        Me.lblEndTime.AutoSize = True
        Me.lblEndTime.Location = New System.Drawing.Point(324, 46)
        Me.lblEndTime.Name = "lblEndTime"
        Me.lblEndTime.Size = New System.Drawing.Size(61, 13)
        Me.lblEndTime.TabIndex = 28
        Me.lblEndTime.Text = "(Local time)"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(324, 22)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(61, 13)
        Me.lblStartTime.TabIndex = 27
        Me.lblStartTime.Text = "(Local time)"
        '
        'dtpEndDate
        '
        Me.dtpEndDate.CustomFormat = "yyyy-MM-dd"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(146, 43)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(97, 20)
        Me.dtpEndDate.TabIndex = 11
        '
        'chkLimitEndDate
        '
        Me.chkLimitEndDate.AutoSize = True
        Me.chkLimitEndDate.Location = New System.Drawing.Point(27, 43)
        Me.chkLimitEndDate.Name = "chkLimitEndDate"
        Me.chkLimitEndDate.Size = New System.Drawing.Size(119, 17)
        Me.chkLimitEndDate.TabIndex = 10
        Me.chkLimitEndDate.Text = "Limit end date/time:"
        Me.chkLimitEndDate.UseVisualStyleBackColor = True
        '
        'dtpStartDate
        '
        Me.dtpStartDate.CustomFormat = "yyyy-MM-dd"
        Me.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartDate.Location = New System.Drawing.Point(146, 19)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(97, 20)
        Me.dtpStartDate.TabIndex = 9
        '
        'chkLimitStartDate
        '
        Me.chkLimitStartDate.AutoSize = True
        Me.chkLimitStartDate.Location = New System.Drawing.Point(27, 20)
        Me.chkLimitStartDate.Name = "chkLimitStartDate"
        Me.chkLimitStartDate.Size = New System.Drawing.Size(121, 17)
        Me.chkLimitStartDate.TabIndex = 8
        Me.chkLimitStartDate.Text = "Limit start date/time:"
        Me.chkLimitStartDate.UseVisualStyleBackColor = True
        '
        'chkFormAutoKML
        '
        Me.chkFormAutoKML.AutoSize = True
        Me.chkFormAutoKML.Location = New System.Drawing.Point(27, 24)
        Me.chkFormAutoKML.Name = "chkFormAutoKML"
        Me.chkFormAutoKML.Size = New System.Drawing.Size(254, 17)
        Me.chkFormAutoKML.TabIndex = 48
        Me.chkFormAutoKML.Text = "Generate new kml file when reports are received"
        Me.chkFormAutoKML.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(42, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(302, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "(KML file is written to file specified below as ""KML Output File"")"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.chkFormAutoKML)
        Me.GroupBox1.Location = New System.Drawing.Point(27, 141)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(417, 73)
        Me.GroupBox1.TabIndex = 50
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatically Generate KML File When New Reports Are Received"
        '
        'chkFilterKML
        '
        Me.chkFilterKML.AutoSize = True
        Me.chkFilterKML.Location = New System.Drawing.Point(54, 109)
        Me.chkFilterKML.Name = "chkFilterKML"
        Me.chkFilterKML.Size = New System.Drawing.Size(312, 17)
        Me.chkFilterKML.TabIndex = 52
        Me.chkFilterKML.Text = "Include only reports corresponding to markers shown on map"
        Me.chkFilterKML.UseVisualStyleBackColor = True
        '
        'GenerateFormKML
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(485, 390)
        Me.Controls.Add(Me.chkFilterKML)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnGenerateFile)
        Me.Controls.Add(Me.GroupBox2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "GenerateFormKML"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Write Form Data to KML File"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnGenerateFile As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFileBrowse As System.Windows.Forms.Button
    Friend WithEvents txtKMLFile As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents dtpEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblEndTime As System.Windows.Forms.Label
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents dtpEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitEndDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitStartDate As System.Windows.Forms.CheckBox
    Friend WithEvents chkFormAutoKML As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkFilterKML As System.Windows.Forms.CheckBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GenerateFormCSV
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GenerateFormCSV))
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.rboDelimTab = New System.Windows.Forms.RadioButton()
        Me.rboDelimComma = New System.Windows.Forms.RadioButton()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnGenerateFile = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnFileBrowse = New System.Windows.Forms.Button()
        Me.txtCSVFile = New System.Windows.Forms.TextBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkUTCtime = New System.Windows.Forms.CheckBox()
        Me.cmbDateFormat = New System.Windows.Forms.ComboBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.dtpEndTime = New System.Windows.Forms.DateTimePicker()
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitEndDate = New System.Windows.Forms.CheckBox()
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitStartDate = New System.Windows.Forms.CheckBox()
        Me.chkFormAutoCSV = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkFilterCSV = New System.Windows.Forms.CheckBox()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.rboDelimTab)
        Me.GroupBox3.Controls.Add(Me.rboDelimComma)
        Me.GroupBox3.Location = New System.Drawing.Point(27, 20)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(169, 56)
        Me.GroupBox3.TabIndex = 44
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Column Delimiter"
        '
        'rboDelimTab
        '
        Me.rboDelimTab.AutoSize = True
        Me.rboDelimTab.Location = New System.Drawing.Point(97, 24)
        Me.rboDelimTab.Name = "rboDelimTab"
        Me.rboDelimTab.Size = New System.Drawing.Size(44, 17)
        Me.rboDelimTab.TabIndex = 12
        Me.rboDelimTab.TabStop = True
        Me.rboDelimTab.Text = "Tab"
        Me.rboDelimTab.UseVisualStyleBackColor = True
        '
        'rboDelimComma
        '
        Me.rboDelimComma.AutoSize = True
        Me.rboDelimComma.Location = New System.Drawing.Point(25, 24)
        Me.rboDelimComma.Name = "rboDelimComma"
        Me.rboDelimComma.Size = New System.Drawing.Size(60, 17)
        Me.rboDelimComma.TabIndex = 11
        Me.rboDelimComma.TabStop = True
        Me.rboDelimComma.Text = "Comma"
        Me.rboDelimComma.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(243, 394)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(109, 31)
        Me.btnExit.TabIndex = 43
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnGenerateFile
        '
        Me.btnGenerateFile.Location = New System.Drawing.Point(69, 394)
        Me.btnGenerateFile.Name = "btnGenerateFile"
        Me.btnGenerateFile.Size = New System.Drawing.Size(109, 31)
        Me.btnGenerateFile.TabIndex = 42
        Me.btnGenerateFile.Text = "Generate CSV File"
        Me.btnGenerateFile.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.btnFileBrowse)
        Me.GroupBox2.Controls.Add(Me.txtCSVFile)
        Me.GroupBox2.Location = New System.Drawing.Point(25, 297)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(419, 71)
        Me.GroupBox2.TabIndex = 41
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "CSV Output File"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(21, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(123, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "(Should be .csv file type)"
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
        'txtCSVFile
        '
        Me.txtCSVFile.Location = New System.Drawing.Point(21, 22)
        Me.txtCSVFile.Name = "txtCSVFile"
        Me.txtCSVFile.Size = New System.Drawing.Size(296, 20)
        Me.txtCSVFile.TabIndex = 6
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkUTCtime)
        Me.GroupBox4.Controls.Add(Me.cmbDateFormat)
        Me.GroupBox4.Location = New System.Drawing.Point(243, 20)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(201, 56)
        Me.GroupBox4.TabIndex = 46
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Format of Dates"
        '
        'chkUTCtime
        '
        Me.chkUTCtime.AutoSize = True
        Me.chkUTCtime.Location = New System.Drawing.Point(108, 24)
        Me.chkUTCtime.Name = "chkUTCtime"
        Me.chkUTCtime.Size = New System.Drawing.Size(70, 17)
        Me.chkUTCtime.TabIndex = 40
        Me.chkUTCtime.Text = "UTC time"
        Me.chkUTCtime.UseVisualStyleBackColor = True
        '
        'cmbDateFormat
        '
        Me.cmbDateFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDateFormat.FormattingEnabled = True
        Me.cmbDateFormat.Items.AddRange(New Object() {"mm/dd/yyyy", "mm/dd/yy", "dd-MMM-yyyy", "dd-MMM-yy", "yyyy-mm-dd", "yyyy/mm/dd", "dd.mm.yyyy", "dd.mm.yy"})
        Me.cmbDateFormat.Location = New System.Drawing.Point(15, 21)
        Me.cmbDateFormat.Name = "cmbDateFormat"
        Me.cmbDateFormat.Size = New System.Drawing.Size(80, 21)
        Me.cmbDateFormat.TabIndex = 39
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
        Me.GroupBox5.Location = New System.Drawing.Point(27, 89)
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
        'chkFormAutoCSV
        '
        Me.chkFormAutoCSV.AutoSize = True
        Me.chkFormAutoCSV.Location = New System.Drawing.Point(27, 24)
        Me.chkFormAutoCSV.Name = "chkFormAutoCSV"
        Me.chkFormAutoCSV.Size = New System.Drawing.Size(255, 17)
        Me.chkFormAutoCSV.TabIndex = 48
        Me.chkFormAutoCSV.Text = "Generate new csv file when reports are received"
        Me.chkFormAutoCSV.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(42, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(300, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "(CSV file is written to file specified below as ""CSV Output File"")"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.chkFormAutoCSV)
        Me.GroupBox1.Location = New System.Drawing.Point(27, 206)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(417, 73)
        Me.GroupBox1.TabIndex = 50
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatically Generate CSV File When New Reports Are Received"
        '
        'chkFilterCSV
        '
        Me.chkFilterCSV.AutoSize = True
        Me.chkFilterCSV.Location = New System.Drawing.Point(54, 175)
        Me.chkFilterCSV.Name = "chkFilterCSV"
        Me.chkFilterCSV.Size = New System.Drawing.Size(312, 17)
        Me.chkFilterCSV.TabIndex = 51
        Me.chkFilterCSV.Text = "Include only reports corresponding to markers shown on map"
        Me.chkFilterCSV.UseVisualStyleBackColor = True
        '
        'GenerateFormCSV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(485, 448)
        Me.Controls.Add(Me.chkFilterCSV)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnGenerateFile)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox4)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "GenerateFormCSV"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Write Form Data to CSV File"
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents rboDelimTab As System.Windows.Forms.RadioButton
    Friend WithEvents rboDelimComma As System.Windows.Forms.RadioButton
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnGenerateFile As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFileBrowse As System.Windows.Forms.Button
    Friend WithEvents txtCSVFile As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkUTCtime As System.Windows.Forms.CheckBox
    Friend WithEvents cmbDateFormat As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents dtpEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblEndTime As System.Windows.Forms.Label
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents dtpEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitEndDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitStartDate As System.Windows.Forms.CheckBox
    Friend WithEvents chkFormAutoCSV As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkFilterCSV As System.Windows.Forms.CheckBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogFormDataMapFilters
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogFormDataMapFilters))
        Me.txtDisplayHours = New System.Windows.Forms.TextBox()
        Me.grdFilters = New System.Windows.Forms.DataGridView()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnClearAllSelections = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rboMustMatchAll = New System.Windows.Forms.RadioButton()
        Me.rboMatchAny = New System.Windows.Forms.RadioButton()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnDeleteFilterSet = New System.Windows.Forms.Button()
        Me.btnCreateFilterSet = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbFilterSet = New System.Windows.Forms.ComboBox()
        Me.chkFilterTextFields = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbHomeColor = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rboShowSelected = New System.Windows.Forms.RadioButton()
        Me.rboShowAll = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbMultiColor = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbDefaultColor = New System.Windows.Forms.ComboBox()
        Me.chkEnableMapFiltering = New System.Windows.Forms.CheckBox()
        Me.rboDateLimitNone = New System.Windows.Forms.RadioButton()
        Me.rboDateLimitHoursOld = New System.Windows.Forms.RadioButton()
        Me.rboDateLimitDateRange = New System.Windows.Forms.RadioButton()
        Me.dtpEndTime = New System.Windows.Forms.DateTimePicker()
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitEndDate = New System.Windows.Forms.CheckBox()
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitStartDate = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        CType(Me.grdFilters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtDisplayHours
        '
        Me.txtDisplayHours.Location = New System.Drawing.Point(306, 36)
        Me.txtDisplayHours.Name = "txtDisplayHours"
        Me.txtDisplayHours.Size = New System.Drawing.Size(45, 20)
        Me.txtDisplayHours.TabIndex = 2
        '
        'grdFilters
        '
        Me.grdFilters.AllowUserToAddRows = False
        Me.grdFilters.AllowUserToDeleteRows = False
        Me.grdFilters.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colName})
        Me.grdFilters.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdFilters.Location = New System.Drawing.Point(25, 135)
        Me.grdFilters.MultiSelect = False
        Me.grdFilters.Name = "grdFilters"
        Me.grdFilters.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdFilters.RowHeadersVisible = False
        Me.grdFilters.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdFilters.RowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdFilters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grdFilters.Size = New System.Drawing.Size(679, 219)
        Me.grdFilters.TabIndex = 3
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colName.HeaderText = "Form field"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colName.Width = 278
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(287, 594)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 30)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(413, 594)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 30)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnClearAllSelections
        '
        Me.btnClearAllSelections.Location = New System.Drawing.Point(25, 365)
        Me.btnClearAllSelections.Name = "btnClearAllSelections"
        Me.btnClearAllSelections.Size = New System.Drawing.Size(123, 24)
        Me.btnClearAllSelections.TabIndex = 6
        Me.btnClearAllSelections.Text = "Clear all selections"
        Me.btnClearAllSelections.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rboMustMatchAll)
        Me.GroupBox1.Controls.Add(Me.rboMatchAny)
        Me.GroupBox1.Controls.Add(Me.GroupBox3)
        Me.GroupBox1.Controls.Add(Me.chkFilterTextFields)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.cmbHomeColor)
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.cmbMultiColor)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cmbDefaultColor)
        Me.GroupBox1.Controls.Add(Me.chkEnableMapFiltering)
        Me.GroupBox1.Controls.Add(Me.btnClearAllSelections)
        Me.GroupBox1.Controls.Add(Me.grdFilters)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 118)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(727, 465)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filter Map by Field Values"
        '
        'rboMustMatchAll
        '
        Me.rboMustMatchAll.AutoSize = True
        Me.rboMustMatchAll.Location = New System.Drawing.Point(387, 108)
        Me.rboMustMatchAll.Name = "rboMustMatchAll"
        Me.rboMustMatchAll.Size = New System.Drawing.Size(317, 17)
        Me.rboMustMatchAll.TabIndex = 27
        Me.rboMustMatchAll.TabStop = True
        Me.rboMustMatchAll.Text = "Select reports matching ALL enabled filter items (Logical AND)"
        Me.rboMustMatchAll.UseVisualStyleBackColor = True
        '
        'rboMatchAny
        '
        Me.rboMatchAny.AutoSize = True
        Me.rboMatchAny.Location = New System.Drawing.Point(25, 108)
        Me.rboMatchAny.Name = "rboMatchAny"
        Me.rboMatchAny.Size = New System.Drawing.Size(315, 17)
        Me.rboMatchAny.TabIndex = 26
        Me.rboMatchAny.TabStop = True
        Me.rboMatchAny.Text = "Select reports that match ANY enabled filter item (Logical OR)"
        Me.rboMatchAny.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnDeleteFilterSet)
        Me.GroupBox3.Controls.Add(Me.btnCreateFilterSet)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.cmbFilterSet)
        Me.GroupBox3.Location = New System.Drawing.Point(25, 28)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(679, 52)
        Me.GroupBox3.TabIndex = 25
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Stored Filter Sets"
        '
        'btnDeleteFilterSet
        '
        Me.btnDeleteFilterSet.Location = New System.Drawing.Point(526, 18)
        Me.btnDeleteFilterSet.Name = "btnDeleteFilterSet"
        Me.btnDeleteFilterSet.Size = New System.Drawing.Size(133, 21)
        Me.btnDeleteFilterSet.TabIndex = 24
        Me.btnDeleteFilterSet.Text = "Remove this filter set"
        Me.btnDeleteFilterSet.UseVisualStyleBackColor = True
        '
        'btnCreateFilterSet
        '
        Me.btnCreateFilterSet.Location = New System.Drawing.Point(324, 18)
        Me.btnCreateFilterSet.Name = "btnCreateFilterSet"
        Me.btnCreateFilterSet.Size = New System.Drawing.Size(182, 21)
        Me.btnCreateFilterSet.TabIndex = 23
        Me.btnCreateFilterSet.Text = "Store current selections as filter set"
        Me.btnCreateFilterSet.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(18, 21)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(49, 13)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Filter set:"
        '
        'cmbFilterSet
        '
        Me.cmbFilterSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFilterSet.FormattingEnabled = True
        Me.cmbFilterSet.Location = New System.Drawing.Point(69, 18)
        Me.cmbFilterSet.MaxDropDownItems = 10
        Me.cmbFilterSet.Name = "cmbFilterSet"
        Me.cmbFilterSet.Size = New System.Drawing.Size(242, 21)
        Me.cmbFilterSet.Sorted = True
        Me.cmbFilterSet.TabIndex = 21
        '
        'chkFilterTextFields
        '
        Me.chkFilterTextFields.AutoSize = True
        Me.chkFilterTextFields.Location = New System.Drawing.Point(148, 86)
        Me.chkFilterTextFields.Name = "chkFilterTextFields"
        Me.chkFilterTextFields.Size = New System.Drawing.Size(563, 17)
        Me.chkFilterTextFields.TabIndex = 20
        Me.chkFilterTextFields.Text = "Include text fields such as comments as filter items  (filter with one or more wo" &
            "rds or phrases separated by commas)"
        Me.chkFilterTextFields.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(504, 431)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(173, 13)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Color of your location marker (QTH)"
        '
        'cmbHomeColor
        '
        Me.cmbHomeColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHomeColor.FormattingEnabled = True
        Me.cmbHomeColor.Items.AddRange(New Object() {"Black", "Blue", "Brown", "Gray", "Green", "Orange", "Purple", "Red", "White", "Yellow"})
        Me.cmbHomeColor.Location = New System.Drawing.Point(430, 427)
        Me.cmbHomeColor.Name = "cmbHomeColor"
        Me.cmbHomeColor.Size = New System.Drawing.Size(70, 21)
        Me.cmbHomeColor.TabIndex = 16
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rboShowSelected)
        Me.GroupBox2.Controls.Add(Me.rboShowAll)
        Me.GroupBox2.Location = New System.Drawing.Point(25, 396)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(318, 60)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Which markers to show on map"
        '
        'rboShowSelected
        '
        Me.rboShowSelected.AutoSize = True
        Me.rboShowSelected.Location = New System.Drawing.Point(19, 35)
        Me.rboShowSelected.Name = "rboShowSelected"
        Me.rboShowSelected.Size = New System.Drawing.Size(205, 17)
        Me.rboShowSelected.TabIndex = 14
        Me.rboShowSelected.TabStop = True
        Me.rboShowSelected.Text = "Display only markers selected by filters"
        Me.rboShowSelected.UseVisualStyleBackColor = True
        '
        'rboShowAll
        '
        Me.rboShowAll.AutoSize = True
        Me.rboShowAll.Location = New System.Drawing.Point(19, 17)
        Me.rboShowAll.Name = "rboShowAll"
        Me.rboShowAll.Size = New System.Drawing.Size(292, 17)
        Me.rboShowAll.TabIndex = 13
        Me.rboShowAll.TabStop = True
        Me.rboShowAll.Text = "Display all markers using colors to indicate selected ones"
        Me.rboShowAll.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(504, 403)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(169, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Color if multiple colors are selected"
        '
        'cmbMultiColor
        '
        Me.cmbMultiColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMultiColor.FormattingEnabled = True
        Me.cmbMultiColor.Items.AddRange(New Object() {"Black", "Blue", "Brown", "Gray", "Green", "Orange", "Purple", "Red", "White", "Yellow"})
        Me.cmbMultiColor.Location = New System.Drawing.Point(430, 399)
        Me.cmbMultiColor.Name = "cmbMultiColor"
        Me.cmbMultiColor.Size = New System.Drawing.Size(70, 21)
        Me.cmbMultiColor.TabIndex = 11
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(504, 376)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(177, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Default color for unselected markers"
        '
        'cmbDefaultColor
        '
        Me.cmbDefaultColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDefaultColor.FormattingEnabled = True
        Me.cmbDefaultColor.Items.AddRange(New Object() {"Black", "Blue", "Brown", "Gray", "Green", "Orange", "Purple", "Red", "White", "Yellow"})
        Me.cmbDefaultColor.Location = New System.Drawing.Point(430, 372)
        Me.cmbDefaultColor.Name = "cmbDefaultColor"
        Me.cmbDefaultColor.Size = New System.Drawing.Size(70, 21)
        Me.cmbDefaultColor.TabIndex = 9
        '
        'chkEnableMapFiltering
        '
        Me.chkEnableMapFiltering.AutoSize = True
        Me.chkEnableMapFiltering.Location = New System.Drawing.Point(25, 86)
        Me.chkEnableMapFiltering.Name = "chkEnableMapFiltering"
        Me.chkEnableMapFiltering.Size = New System.Drawing.Size(118, 17)
        Me.chkEnableMapFiltering.TabIndex = 8
        Me.chkEnableMapFiltering.Text = "Enable map filtering"
        Me.chkEnableMapFiltering.UseVisualStyleBackColor = True
        '
        'rboDateLimitNone
        '
        Me.rboDateLimitNone.AutoSize = True
        Me.rboDateLimitNone.Location = New System.Drawing.Point(28, 17)
        Me.rboDateLimitNone.Name = "rboDateLimitNone"
        Me.rboDateLimitNone.Size = New System.Drawing.Size(183, 17)
        Me.rboDateLimitNone.TabIndex = 10
        Me.rboDateLimitNone.TabStop = True
        Me.rboDateLimitNone.Text = "Do not limit reports by age or date"
        Me.rboDateLimitNone.UseVisualStyleBackColor = True
        '
        'rboDateLimitHoursOld
        '
        Me.rboDateLimitHoursOld.AutoSize = True
        Me.rboDateLimitHoursOld.Location = New System.Drawing.Point(28, 37)
        Me.rboDateLimitHoursOld.Name = "rboDateLimitHoursOld"
        Me.rboDateLimitHoursOld.Size = New System.Drawing.Size(278, 17)
        Me.rboDateLimitHoursOld.TabIndex = 11
        Me.rboDateLimitHoursOld.TabStop = True
        Me.rboDateLimitHoursOld.Text = "Only display reports more recent than this many hours:"
        Me.rboDateLimitHoursOld.UseVisualStyleBackColor = True
        '
        'rboDateLimitDateRange
        '
        Me.rboDateLimitDateRange.AutoSize = True
        Me.rboDateLimitDateRange.Location = New System.Drawing.Point(28, 66)
        Me.rboDateLimitDateRange.Name = "rboDateLimitDateRange"
        Me.rboDateLimitDateRange.Size = New System.Drawing.Size(134, 17)
        Me.rboDateLimitDateRange.TabIndex = 12
        Me.rboDateLimitDateRange.TabStop = True
        Me.rboDateLimitDateRange.Text = "Limit to this date range:"
        Me.rboDateLimitDateRange.UseVisualStyleBackColor = True
        '
        'dtpEndTime
        '
        Me.dtpEndTime.CustomFormat = "HH:mm"
        Me.dtpEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndTime.Location = New System.Drawing.Point(399, 81)
        Me.dtpEndTime.Name = "dtpEndTime"
        Me.dtpEndTime.ShowUpDown = True
        Me.dtpEndTime.Size = New System.Drawing.Size(54, 20)
        Me.dtpEndTime.TabIndex = 38
        '
        'dtpStartTime
        '
        Me.dtpStartTime.CustomFormat = "HH:mm"
        Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartTime.Location = New System.Drawing.Point(398, 60)
        Me.dtpStartTime.Name = "dtpStartTime"
        Me.dtpStartTime.ShowUpDown = True
        Me.dtpStartTime.Size = New System.Drawing.Size(54, 20)
        Me.dtpStartTime.TabIndex = 37
        '
        'lblEndTime
        '
        Me.lblEndTime.AutoSize = True
        Me.lblEndTime.Location = New System.Drawing.Point(458, 84)
        Me.lblEndTime.Name = "lblEndTime"
        Me.lblEndTime.Size = New System.Drawing.Size(61, 13)
        Me.lblEndTime.TabIndex = 36
        Me.lblEndTime.Text = "(Local time)"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(458, 63)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(61, 13)
        Me.lblStartTime.TabIndex = 35
        Me.lblStartTime.Text = "(Local time)"
        '
        'dtpEndDate
        '
        Me.dtpEndDate.CustomFormat = "yyyy-MM-dd"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(280, 81)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(97, 20)
        Me.dtpEndDate.TabIndex = 34
        '
        'chkLimitEndDate
        '
        Me.chkLimitEndDate.AutoSize = True
        Me.chkLimitEndDate.Location = New System.Drawing.Point(161, 81)
        Me.chkLimitEndDate.Name = "chkLimitEndDate"
        Me.chkLimitEndDate.Size = New System.Drawing.Size(119, 17)
        Me.chkLimitEndDate.TabIndex = 33
        Me.chkLimitEndDate.Text = "Limit end date/time:"
        Me.chkLimitEndDate.UseVisualStyleBackColor = True
        '
        'dtpStartDate
        '
        Me.dtpStartDate.CustomFormat = "yyyy-MM-dd"
        Me.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartDate.Location = New System.Drawing.Point(280, 60)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(97, 20)
        Me.dtpStartDate.TabIndex = 32
        '
        'chkLimitStartDate
        '
        Me.chkLimitStartDate.AutoSize = True
        Me.chkLimitStartDate.Location = New System.Drawing.Point(161, 61)
        Me.chkLimitStartDate.Name = "chkLimitStartDate"
        Me.chkLimitStartDate.Size = New System.Drawing.Size(121, 17)
        Me.chkLimitStartDate.TabIndex = 31
        Me.chkLimitStartDate.Text = "Limit start date/time:"
        Me.chkLimitStartDate.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.dtpEndTime)
        Me.GroupBox4.Controls.Add(Me.dtpStartTime)
        Me.GroupBox4.Controls.Add(Me.lblEndTime)
        Me.GroupBox4.Controls.Add(Me.lblStartTime)
        Me.GroupBox4.Controls.Add(Me.dtpEndDate)
        Me.GroupBox4.Controls.Add(Me.chkLimitEndDate)
        Me.GroupBox4.Controls.Add(Me.dtpStartDate)
        Me.GroupBox4.Controls.Add(Me.chkLimitStartDate)
        Me.GroupBox4.Controls.Add(Me.rboDateLimitDateRange)
        Me.GroupBox4.Controls.Add(Me.rboDateLimitHoursOld)
        Me.GroupBox4.Controls.Add(Me.rboDateLimitNone)
        Me.GroupBox4.Controls.Add(Me.txtDisplayHours)
        Me.GroupBox4.Location = New System.Drawing.Point(24, 5)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(546, 110)
        Me.GroupBox4.TabIndex = 39
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Age and Date Limits on Reports"
        '
        'DialogFormDataMapFilters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(781, 636)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogFormDataMapFilters"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Form Data Map Filters"
        CType(Me.grdFilters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtDisplayHours As System.Windows.Forms.TextBox
    Friend WithEvents grdFilters As System.Windows.Forms.DataGridView
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnClearAllSelections As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnableMapFiltering As System.Windows.Forms.CheckBox
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmbDefaultColor As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbMultiColor As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rboShowSelected As System.Windows.Forms.RadioButton
    Friend WithEvents rboShowAll As System.Windows.Forms.RadioButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbHomeColor As System.Windows.Forms.ComboBox
    Friend WithEvents chkFilterTextFields As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnDeleteFilterSet As System.Windows.Forms.Button
    Friend WithEvents btnCreateFilterSet As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbFilterSet As System.Windows.Forms.ComboBox
    Friend WithEvents rboMatchAny As System.Windows.Forms.RadioButton
    Friend WithEvents rboMustMatchAll As System.Windows.Forms.RadioButton
    Friend WithEvents rboDateLimitNone As System.Windows.Forms.RadioButton
    Friend WithEvents rboDateLimitHoursOld As System.Windows.Forms.RadioButton
    Friend WithEvents rboDateLimitDateRange As System.Windows.Forms.RadioButton
    Friend WithEvents dtpEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblEndTime As System.Windows.Forms.Label
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents dtpEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitEndDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitStartDate As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
End Class

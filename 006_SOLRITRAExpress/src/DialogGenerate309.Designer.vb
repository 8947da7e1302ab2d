<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogGenerate309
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogGenerate309))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkIncludeInbox = New System.Windows.Forms.CheckBox()
        Me.chkIncludeReadMessages = New System.Windows.Forms.CheckBox()
        Me.chkIncludeSavedMessages = New System.Windows.Forms.CheckBox()
        Me.chkIncludeOutbox = New System.Windows.Forms.CheckBox()
        Me.chkIncludeSentMessages = New System.Windows.Forms.CheckBox()
        Me.chkIncludeDrafts = New System.Windows.Forms.CheckBox()
        Me.chkIncludeDeleted = New System.Windows.Forms.CheckBox()
        Me.chkLimitStartDate = New System.Windows.Forms.CheckBox()
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitEndDate = New System.Windows.Forms.CheckBox()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        Me.btnGenerate309 = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtOutputPdfFile = New System.Windows.Forms.TextBox()
        Me.btnPdfBrowse = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtTaskId = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtTaskName = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtOperationalPeriod = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtOperatorName = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtStationId = New System.Windows.Forms.TextBox()
        Me.lblStartZone = New System.Windows.Forms.Label()
        Me.lblEndZone = New System.Windows.Forms.Label()
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
        Me.dtpEndTime = New System.Windows.Forms.DateTimePicker()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkIncludeGlobal2 = New System.Windows.Forms.CheckBox()
        Me.cmbGlobal2 = New System.Windows.Forms.ComboBox()
        Me.cmbGlobal1 = New System.Windows.Forms.ComboBox()
        Me.chkIncludeGlobal1 = New System.Windows.Forms.CheckBox()
        Me.cmbCustom2 = New System.Windows.Forms.ComboBox()
        Me.cmbCustom1 = New System.Windows.Forms.ComboBox()
        Me.chkIncludeCustom2 = New System.Windows.Forms.CheckBox()
        Me.chkIncludeCustom1 = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkSelectUTC = New System.Windows.Forms.CheckBox()
        Me.rboSeparateRecipients = New System.Windows.Forms.RadioButton()
        Me.rboCombineRecipients = New System.Windows.Forms.RadioButton()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnSetPageSize = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chk309UTCtime = New System.Windows.Forms.CheckBox()
        Me.cmb309DateFormat = New System.Windows.Forms.ComboBox()
        Me.btnGenerateCSV = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(54, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(442, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Generate Form 309 Communications Log as a pdf File"
        '
        'chkIncludeInbox
        '
        Me.chkIncludeInbox.AutoSize = True
        Me.chkIncludeInbox.Location = New System.Drawing.Point(28, 16)
        Me.chkIncludeInbox.Name = "chkIncludeInbox"
        Me.chkIncludeInbox.Size = New System.Drawing.Size(52, 17)
        Me.chkIncludeInbox.TabIndex = 1
        Me.chkIncludeInbox.Text = "Inbox"
        Me.chkIncludeInbox.UseVisualStyleBackColor = True
        '
        'chkIncludeReadMessages
        '
        Me.chkIncludeReadMessages.AutoSize = True
        Me.chkIncludeReadMessages.Location = New System.Drawing.Point(28, 34)
        Me.chkIncludeReadMessages.Name = "chkIncludeReadMessages"
        Me.chkIncludeReadMessages.Size = New System.Drawing.Size(52, 17)
        Me.chkIncludeReadMessages.TabIndex = 2
        Me.chkIncludeReadMessages.Text = "Read"
        Me.chkIncludeReadMessages.UseVisualStyleBackColor = True
        '
        'chkIncludeSavedMessages
        '
        Me.chkIncludeSavedMessages.AutoSize = True
        Me.chkIncludeSavedMessages.Location = New System.Drawing.Point(28, 52)
        Me.chkIncludeSavedMessages.Name = "chkIncludeSavedMessages"
        Me.chkIncludeSavedMessages.Size = New System.Drawing.Size(57, 17)
        Me.chkIncludeSavedMessages.TabIndex = 3
        Me.chkIncludeSavedMessages.Text = "Saved"
        Me.chkIncludeSavedMessages.UseVisualStyleBackColor = True
        '
        'chkIncludeOutbox
        '
        Me.chkIncludeOutbox.AutoSize = True
        Me.chkIncludeOutbox.Location = New System.Drawing.Point(99, 16)
        Me.chkIncludeOutbox.Name = "chkIncludeOutbox"
        Me.chkIncludeOutbox.Size = New System.Drawing.Size(60, 17)
        Me.chkIncludeOutbox.TabIndex = 4
        Me.chkIncludeOutbox.Text = "Outbox"
        Me.chkIncludeOutbox.UseVisualStyleBackColor = True
        '
        'chkIncludeSentMessages
        '
        Me.chkIncludeSentMessages.AutoSize = True
        Me.chkIncludeSentMessages.Location = New System.Drawing.Point(99, 34)
        Me.chkIncludeSentMessages.Name = "chkIncludeSentMessages"
        Me.chkIncludeSentMessages.Size = New System.Drawing.Size(48, 17)
        Me.chkIncludeSentMessages.TabIndex = 5
        Me.chkIncludeSentMessages.Text = "Sent"
        Me.chkIncludeSentMessages.UseVisualStyleBackColor = True
        '
        'chkIncludeDrafts
        '
        Me.chkIncludeDrafts.AutoSize = True
        Me.chkIncludeDrafts.Location = New System.Drawing.Point(171, 16)
        Me.chkIncludeDrafts.Name = "chkIncludeDrafts"
        Me.chkIncludeDrafts.Size = New System.Drawing.Size(54, 17)
        Me.chkIncludeDrafts.TabIndex = 6
        Me.chkIncludeDrafts.Text = "Drafts"
        Me.chkIncludeDrafts.UseVisualStyleBackColor = True
        '
        'chkIncludeDeleted
        '
        Me.chkIncludeDeleted.AutoSize = True
        Me.chkIncludeDeleted.Location = New System.Drawing.Point(171, 34)
        Me.chkIncludeDeleted.Name = "chkIncludeDeleted"
        Me.chkIncludeDeleted.Size = New System.Drawing.Size(63, 17)
        Me.chkIncludeDeleted.TabIndex = 7
        Me.chkIncludeDeleted.Text = "Deleted"
        Me.chkIncludeDeleted.UseVisualStyleBackColor = True
        '
        'chkLimitStartDate
        '
        Me.chkLimitStartDate.AutoSize = True
        Me.chkLimitStartDate.Location = New System.Drawing.Point(27, 19)
        Me.chkLimitStartDate.Name = "chkLimitStartDate"
        Me.chkLimitStartDate.Size = New System.Drawing.Size(121, 17)
        Me.chkLimitStartDate.TabIndex = 8
        Me.chkLimitStartDate.Text = "Limit start date/time:"
        Me.chkLimitStartDate.UseVisualStyleBackColor = True
        '
        'dtpStartDate
        '
        Me.dtpStartDate.CustomFormat = "yyyy-MM-dd"
        Me.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartDate.Location = New System.Drawing.Point(146, 18)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(97, 20)
        Me.dtpStartDate.TabIndex = 9
        '
        'chkLimitEndDate
        '
        Me.chkLimitEndDate.AutoSize = True
        Me.chkLimitEndDate.Location = New System.Drawing.Point(27, 42)
        Me.chkLimitEndDate.Name = "chkLimitEndDate"
        Me.chkLimitEndDate.Size = New System.Drawing.Size(119, 17)
        Me.chkLimitEndDate.TabIndex = 10
        Me.chkLimitEndDate.Text = "Limit end date/time:"
        Me.chkLimitEndDate.UseVisualStyleBackColor = True
        '
        'dtpEndDate
        '
        Me.dtpEndDate.CustomFormat = "yyyy-MM-dd"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(146, 42)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(97, 20)
        Me.dtpEndDate.TabIndex = 11
        '
        'btnGenerate309
        '
        Me.btnGenerate309.Location = New System.Drawing.Point(51, 565)
        Me.btnGenerate309.Name = "btnGenerate309"
        Me.btnGenerate309.Size = New System.Drawing.Size(126, 32)
        Me.btnGenerate309.TabIndex = 12
        Me.btnGenerate309.Text = "Generate 309 PDF"
        Me.btnGenerate309.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(370, 565)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(126, 32)
        Me.btnExit.TabIndex = 13
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(59, 532)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Output pdf file:"
        '
        'txtOutputPdfFile
        '
        Me.txtOutputPdfFile.Location = New System.Drawing.Point(155, 530)
        Me.txtOutputPdfFile.Name = "txtOutputPdfFile"
        Me.txtOutputPdfFile.Size = New System.Drawing.Size(245, 20)
        Me.txtOutputPdfFile.TabIndex = 15
        '
        'btnPdfBrowse
        '
        Me.btnPdfBrowse.Location = New System.Drawing.Point(405, 530)
        Me.btnPdfBrowse.Name = "btnPdfBrowse"
        Me.btnPdfBrowse.Size = New System.Drawing.Size(60, 20)
        Me.btnPdfBrowse.TabIndex = 16
        Me.btnPdfBrowse.Text = "Browse"
        Me.btnPdfBrowse.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(59, 400)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 13)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Task ID:"
        '
        'txtTaskId
        '
        Me.txtTaskId.Location = New System.Drawing.Point(155, 397)
        Me.txtTaskId.Name = "txtTaskId"
        Me.txtTaskId.Size = New System.Drawing.Size(245, 20)
        Me.txtTaskId.TabIndex = 18
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(59, 423)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.TabIndex = 19
        Me.Label4.Text = "Task Name:"
        '
        'txtTaskName
        '
        Me.txtTaskName.Location = New System.Drawing.Point(155, 421)
        Me.txtTaskName.Name = "txtTaskName"
        Me.txtTaskName.Size = New System.Drawing.Size(245, 20)
        Me.txtTaskName.TabIndex = 20
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(59, 448)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 13)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "Operational period:"
        '
        'txtOperationalPeriod
        '
        Me.txtOperationalPeriod.Location = New System.Drawing.Point(155, 445)
        Me.txtOperationalPeriod.Name = "txtOperationalPeriod"
        Me.txtOperationalPeriod.Size = New System.Drawing.Size(245, 20)
        Me.txtOperationalPeriod.TabIndex = 22
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(59, 471)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(80, 13)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "Operator name:"
        '
        'txtOperatorName
        '
        Me.txtOperatorName.Location = New System.Drawing.Point(155, 469)
        Me.txtOperatorName.Name = "txtOperatorName"
        Me.txtOperatorName.Size = New System.Drawing.Size(245, 20)
        Me.txtOperatorName.TabIndex = 24
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(59, 495)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(57, 13)
        Me.Label7.TabIndex = 25
        Me.Label7.Text = "Station ID:"
        '
        'txtStationId
        '
        Me.txtStationId.Location = New System.Drawing.Point(155, 493)
        Me.txtStationId.Name = "txtStationId"
        Me.txtStationId.Size = New System.Drawing.Size(245, 20)
        Me.txtStationId.TabIndex = 26
        '
        'lblStartZone
        '
        Me.lblStartZone.AutoSize = True
        Me.lblStartZone.Location = New System.Drawing.Point(317, 21)
        Me.lblStartZone.Name = "lblStartZone"
        Me.lblStartZone.Size = New System.Drawing.Size(61, 13)
        Me.lblStartZone.TabIndex = 27
        Me.lblStartZone.Text = "(Local time)"
        '
        'lblEndZone
        '
        Me.lblEndZone.AutoSize = True
        Me.lblEndZone.Location = New System.Drawing.Point(317, 45)
        Me.lblEndZone.Name = "lblEndZone"
        Me.lblEndZone.Size = New System.Drawing.Size(61, 13)
        Me.lblEndZone.TabIndex = 28
        Me.lblEndZone.Text = "(Local time)"
        '
        'dtpStartTime
        '
        Me.dtpStartTime.CustomFormat = "HH:mm"
        Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartTime.Location = New System.Drawing.Point(257, 18)
        Me.dtpStartTime.Name = "dtpStartTime"
        Me.dtpStartTime.ShowUpDown = True
        Me.dtpStartTime.Size = New System.Drawing.Size(54, 20)
        Me.dtpStartTime.TabIndex = 29
        '
        'dtpEndTime
        '
        Me.dtpEndTime.CustomFormat = "HH:mm"
        Me.dtpEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndTime.Location = New System.Drawing.Point(258, 42)
        Me.dtpEndTime.Name = "dtpEndTime"
        Me.dtpEndTime.ShowUpDown = True
        Me.dtpEndTime.Size = New System.Drawing.Size(54, 20)
        Me.dtpEndTime.TabIndex = 30
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkIncludeGlobal2)
        Me.GroupBox1.Controls.Add(Me.cmbGlobal2)
        Me.GroupBox1.Controls.Add(Me.cmbGlobal1)
        Me.GroupBox1.Controls.Add(Me.chkIncludeGlobal1)
        Me.GroupBox1.Controls.Add(Me.cmbCustom2)
        Me.GroupBox1.Controls.Add(Me.cmbCustom1)
        Me.GroupBox1.Controls.Add(Me.chkIncludeCustom2)
        Me.GroupBox1.Controls.Add(Me.chkIncludeCustom1)
        Me.GroupBox1.Controls.Add(Me.chkIncludeDeleted)
        Me.GroupBox1.Controls.Add(Me.chkIncludeDrafts)
        Me.GroupBox1.Controls.Add(Me.chkIncludeSentMessages)
        Me.GroupBox1.Controls.Add(Me.chkIncludeOutbox)
        Me.GroupBox1.Controls.Add(Me.chkIncludeSavedMessages)
        Me.GroupBox1.Controls.Add(Me.chkIncludeReadMessages)
        Me.GroupBox1.Controls.Add(Me.chkIncludeInbox)
        Me.GroupBox1.Location = New System.Drawing.Point(29, 48)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(473, 125)
        Me.GroupBox1.TabIndex = 31
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select Message Mailboxes"
        '
        'chkIncludeGlobal2
        '
        Me.chkIncludeGlobal2.AutoSize = True
        Me.chkIncludeGlobal2.Location = New System.Drawing.Point(242, 94)
        Me.chkIncludeGlobal2.Name = "chkIncludeGlobal2"
        Me.chkIncludeGlobal2.Size = New System.Drawing.Size(68, 17)
        Me.chkIncludeGlobal2.TabIndex = 15
        Me.chkIncludeGlobal2.Text = "Global 2:"
        Me.chkIncludeGlobal2.UseVisualStyleBackColor = True
        '
        'cmbGlobal2
        '
        Me.cmbGlobal2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGlobal2.FormattingEnabled = True
        Me.cmbGlobal2.Location = New System.Drawing.Point(321, 93)
        Me.cmbGlobal2.Name = "cmbGlobal2"
        Me.cmbGlobal2.Size = New System.Drawing.Size(120, 21)
        Me.cmbGlobal2.TabIndex = 14
        '
        'cmbGlobal1
        '
        Me.cmbGlobal1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGlobal1.FormattingEnabled = True
        Me.cmbGlobal1.Location = New System.Drawing.Point(321, 67)
        Me.cmbGlobal1.Name = "cmbGlobal1"
        Me.cmbGlobal1.Size = New System.Drawing.Size(120, 21)
        Me.cmbGlobal1.TabIndex = 13
        '
        'chkIncludeGlobal1
        '
        Me.chkIncludeGlobal1.AutoSize = True
        Me.chkIncludeGlobal1.Location = New System.Drawing.Point(242, 67)
        Me.chkIncludeGlobal1.Name = "chkIncludeGlobal1"
        Me.chkIncludeGlobal1.Size = New System.Drawing.Size(68, 17)
        Me.chkIncludeGlobal1.TabIndex = 12
        Me.chkIncludeGlobal1.Text = "Global 1:"
        Me.chkIncludeGlobal1.UseVisualStyleBackColor = True
        '
        'cmbCustom2
        '
        Me.cmbCustom2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCustom2.FormattingEnabled = True
        Me.cmbCustom2.Location = New System.Drawing.Point(321, 40)
        Me.cmbCustom2.Name = "cmbCustom2"
        Me.cmbCustom2.Size = New System.Drawing.Size(120, 21)
        Me.cmbCustom2.TabIndex = 11
        '
        'cmbCustom1
        '
        Me.cmbCustom1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCustom1.FormattingEnabled = True
        Me.cmbCustom1.Location = New System.Drawing.Point(321, 14)
        Me.cmbCustom1.Name = "cmbCustom1"
        Me.cmbCustom1.Size = New System.Drawing.Size(120, 21)
        Me.cmbCustom1.TabIndex = 10
        '
        'chkIncludeCustom2
        '
        Me.chkIncludeCustom2.AutoSize = True
        Me.chkIncludeCustom2.Location = New System.Drawing.Point(242, 41)
        Me.chkIncludeCustom2.Name = "chkIncludeCustom2"
        Me.chkIncludeCustom2.Size = New System.Drawing.Size(79, 17)
        Me.chkIncludeCustom2.TabIndex = 9
        Me.chkIncludeCustom2.Text = "Personal 2:"
        Me.chkIncludeCustom2.UseVisualStyleBackColor = True
        '
        'chkIncludeCustom1
        '
        Me.chkIncludeCustom1.AutoSize = True
        Me.chkIncludeCustom1.Location = New System.Drawing.Point(242, 16)
        Me.chkIncludeCustom1.Name = "chkIncludeCustom1"
        Me.chkIncludeCustom1.Size = New System.Drawing.Size(79, 17)
        Me.chkIncludeCustom1.TabIndex = 8
        Me.chkIncludeCustom1.Text = "Personal 1:"
        Me.chkIncludeCustom1.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkSelectUTC)
        Me.GroupBox2.Controls.Add(Me.dtpEndTime)
        Me.GroupBox2.Controls.Add(Me.dtpStartTime)
        Me.GroupBox2.Controls.Add(Me.lblEndZone)
        Me.GroupBox2.Controls.Add(Me.lblStartZone)
        Me.GroupBox2.Controls.Add(Me.dtpEndDate)
        Me.GroupBox2.Controls.Add(Me.chkLimitEndDate)
        Me.GroupBox2.Controls.Add(Me.dtpStartDate)
        Me.GroupBox2.Controls.Add(Me.chkLimitStartDate)
        Me.GroupBox2.Location = New System.Drawing.Point(29, 180)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(473, 75)
        Me.GroupBox2.TabIndex = 32
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Message Date Range"
        '
        'chkSelectUTC
        '
        Me.chkSelectUTC.AutoSize = True
        Me.chkSelectUTC.Location = New System.Drawing.Point(390, 33)
        Me.chkSelectUTC.Name = "chkSelectUTC"
        Me.chkSelectUTC.Size = New System.Drawing.Size(70, 17)
        Me.chkSelectUTC.TabIndex = 31
        Me.chkSelectUTC.Text = "UTC time"
        Me.chkSelectUTC.UseVisualStyleBackColor = True
        '
        'rboSeparateRecipients
        '
        Me.rboSeparateRecipients.AutoSize = True
        Me.rboSeparateRecipients.Location = New System.Drawing.Point(27, 17)
        Me.rboSeparateRecipients.Name = "rboSeparateRecipients"
        Me.rboSeparateRecipients.Size = New System.Drawing.Size(179, 17)
        Me.rboSeparateRecipients.TabIndex = 33
        Me.rboSeparateRecipients.TabStop = True
        Me.rboSeparateRecipients.Text = "Separate entry for each recipient"
        Me.rboSeparateRecipients.UseVisualStyleBackColor = True
        '
        'rboCombineRecipients
        '
        Me.rboCombineRecipients.AutoSize = True
        Me.rboCombineRecipients.Location = New System.Drawing.Point(27, 36)
        Me.rboCombineRecipients.Name = "rboCombineRecipients"
        Me.rboCombineRecipients.Size = New System.Drawing.Size(199, 17)
        Me.rboCombineRecipients.TabIndex = 34
        Me.rboCombineRecipients.TabStop = True
        Me.rboCombineRecipients.Text = "Combine recipients into a single entry"
        Me.rboCombineRecipients.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnSetPageSize)
        Me.GroupBox3.Controls.Add(Me.rboCombineRecipients)
        Me.GroupBox3.Controls.Add(Me.rboSeparateRecipients)
        Me.GroupBox3.Location = New System.Drawing.Point(29, 260)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(473, 63)
        Me.GroupBox3.TabIndex = 35
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Page Layout Options"
        '
        'btnSetPageSize
        '
        Me.btnSetPageSize.Location = New System.Drawing.Point(279, 21)
        Me.btnSetPageSize.Name = "btnSetPageSize"
        Me.btnSetPageSize.Size = New System.Drawing.Size(123, 27)
        Me.btnSetPageSize.TabIndex = 35
        Me.btnSetPageSize.Text = "Set Page Layout"
        Me.btnSetPageSize.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chk309UTCtime)
        Me.GroupBox4.Controls.Add(Me.cmb309DateFormat)
        Me.GroupBox4.Location = New System.Drawing.Point(29, 331)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(473, 48)
        Me.GroupBox4.TabIndex = 39
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Format of Dates on Report"
        '
        'chk309UTCtime
        '
        Me.chk309UTCtime.AutoSize = True
        Me.chk309UTCtime.Location = New System.Drawing.Point(145, 19)
        Me.chk309UTCtime.Name = "chk309UTCtime"
        Me.chk309UTCtime.Size = New System.Drawing.Size(70, 17)
        Me.chk309UTCtime.TabIndex = 40
        Me.chk309UTCtime.Text = "UTC time"
        Me.chk309UTCtime.UseVisualStyleBackColor = True
        '
        'cmb309DateFormat
        '
        Me.cmb309DateFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb309DateFormat.FormattingEnabled = True
        Me.cmb309DateFormat.Items.AddRange(New Object() {"mm/dd/yyyy", "mm/dd/yy", "dd-MMM-yyyy", "dd-MMM-yy", "yyyy-mm-dd", "yyyy/mm/dd", "dd.mm.yyyy", "dd.mm.yy"})
        Me.cmb309DateFormat.Location = New System.Drawing.Point(27, 17)
        Me.cmb309DateFormat.Name = "cmb309DateFormat"
        Me.cmb309DateFormat.Size = New System.Drawing.Size(99, 21)
        Me.cmb309DateFormat.TabIndex = 39
        '
        'btnGenerateCSV
        '
        Me.btnGenerateCSV.Location = New System.Drawing.Point(210, 565)
        Me.btnGenerateCSV.Name = "btnGenerateCSV"
        Me.btnGenerateCSV.Size = New System.Drawing.Size(126, 32)
        Me.btnGenerateCSV.TabIndex = 40
        Me.btnGenerateCSV.Text = "Generate CSV File"
        Me.btnGenerateCSV.UseVisualStyleBackColor = True
        '
        'DialogGenerate309
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(556, 617)
        Me.Controls.Add(Me.btnGenerateCSV)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtStationId)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtOperatorName)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtOperationalPeriod)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtTaskName)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtTaskId)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnPdfBrowse)
        Me.Controls.Add(Me.txtOutputPdfFile)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnGenerate309)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogGenerate309"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Generate Form 309 Communications Log"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkIncludeInbox As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeReadMessages As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeSavedMessages As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeOutbox As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeSentMessages As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeDrafts As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeDeleted As System.Windows.Forms.CheckBox
    Friend WithEvents chkLimitStartDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitEndDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtpEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnGenerate309 As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtOutputPdfFile As System.Windows.Forms.TextBox
    Friend WithEvents btnPdfBrowse As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtTaskId As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtTaskName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtOperationalPeriod As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtOperatorName As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtStationId As System.Windows.Forms.TextBox
    Friend WithEvents lblStartZone As System.Windows.Forms.Label
    Friend WithEvents lblEndZone As System.Windows.Forms.Label
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rboSeparateRecipients As System.Windows.Forms.RadioButton
    Friend WithEvents rboCombineRecipients As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSetPageSize As System.Windows.Forms.Button
    Friend WithEvents cmbCustom2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCustom1 As System.Windows.Forms.ComboBox
    Friend WithEvents chkIncludeCustom2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeCustom1 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbGlobal1 As System.Windows.Forms.ComboBox
    Friend WithEvents chkIncludeGlobal1 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmb309DateFormat As System.Windows.Forms.ComboBox
    Friend WithEvents chk309UTCtime As CheckBox
    Friend WithEvents btnGenerateCSV As Button
    Friend WithEvents chkIncludeGlobal2 As CheckBox
    Friend WithEvents cmbGlobal2 As ComboBox
    Friend WithEvents chkSelectUTC As CheckBox
End Class

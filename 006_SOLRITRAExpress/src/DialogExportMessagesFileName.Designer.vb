<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogExportMessagesFileName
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogExportMessagesFileName))
        Me.lblExportFile = New System.Windows.Forms.Label()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.dtpEndTime = New System.Windows.Forms.DateTimePicker()
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitEndDate = New System.Windows.Forms.CheckBox()
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitStartDate = New System.Windows.Forms.CheckBox()
        Me.gbDateRange = New System.Windows.Forms.GroupBox()
        Me.lblExportSelected = New System.Windows.Forms.Label()
        Me.gbDateRange.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblExportFile
        '
        Me.lblExportFile.AutoSize = True
        Me.lblExportFile.Location = New System.Drawing.Point(12, 38)
        Me.lblExportFile.Name = "lblExportFile"
        Me.lblExportFile.Size = New System.Drawing.Size(102, 13)
        Me.lblExportFile.TabIndex = 0
        Me.lblExportFile.Text = "Export messages to:"
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(117, 37)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(338, 20)
        Me.txtFileName.TabIndex = 1
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(461, 37)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(60, 20)
        Me.btnBrowse.TabIndex = 2
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(160, 176)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(87, 30)
        Me.btnExport.TabIndex = 3
        Me.btnExport.Text = "Export"
        Me.btnExport.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(302, 176)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(87, 30)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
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
        Me.lblEndTime.Size = New System.Drawing.Size(35, 13)
        Me.lblEndTime.TabIndex = 28
        Me.lblEndTime.Text = "(UTC)"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(324, 22)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(35, 13)
        Me.lblStartTime.TabIndex = 27
        Me.lblStartTime.Text = "(UTC)"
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
        'gbDateRange
        '
        Me.gbDateRange.Controls.Add(Me.dtpEndTime)
        Me.gbDateRange.Controls.Add(Me.dtpStartTime)
        Me.gbDateRange.Controls.Add(Me.lblEndTime)
        Me.gbDateRange.Controls.Add(Me.lblStartTime)
        Me.gbDateRange.Controls.Add(Me.dtpEndDate)
        Me.gbDateRange.Controls.Add(Me.chkLimitEndDate)
        Me.gbDateRange.Controls.Add(Me.dtpStartDate)
        Me.gbDateRange.Controls.Add(Me.chkLimitStartDate)
        Me.gbDateRange.Location = New System.Drawing.Point(66, 81)
        Me.gbDateRange.Name = "gbDateRange"
        Me.gbDateRange.Size = New System.Drawing.Size(400, 75)
        Me.gbDateRange.TabIndex = 55
        Me.gbDateRange.TabStop = False
        Me.gbDateRange.Text = "Selection Date Range"
        '
        'lblExportSelected
        '
        Me.lblExportSelected.AutoSize = True
        Me.lblExportSelected.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExportSelected.Location = New System.Drawing.Point(117, 10)
        Me.lblExportSelected.Name = "lblExportSelected"
        Me.lblExportSelected.Size = New System.Drawing.Size(357, 16)
        Me.lblExportSelected.TabIndex = 56
        Me.lblExportSelected.Text = "Export Group of Messages Selected on Main Message List"
        '
        'DialogExportMessagesFileName
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(549, 222)
        Me.Controls.Add(Me.lblExportSelected)
        Me.Controls.Add(Me.gbDateRange)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtFileName)
        Me.Controls.Add(Me.lblExportFile)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogExportMessagesFileName"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Message Export File Name"
        Me.gbDateRange.ResumeLayout(False)
        Me.gbDateRange.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblExportFile As Label
    Friend WithEvents txtFileName As TextBox
    Friend WithEvents btnBrowse As Button
    Friend WithEvents btnExport As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents dtpEndTime As DateTimePicker
    Friend WithEvents dtpStartTime As DateTimePicker
    Friend WithEvents lblEndTime As Label
    Friend WithEvents lblStartTime As Label
    Friend WithEvents dtpEndDate As DateTimePicker
    Friend WithEvents chkLimitEndDate As CheckBox
    Friend WithEvents dtpStartDate As DateTimePicker
    Friend WithEvents chkLimitStartDate As CheckBox
    Friend WithEvents gbDateRange As GroupBox
    Friend WithEvents lblExportSelected As Label
End Class

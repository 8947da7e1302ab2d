<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogFormDataReport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogFormDataReport))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbFormName = New System.Windows.Forms.ComboBox()
        Me.btnDisplayMap = New System.Windows.Forms.Button()
        Me.btnGenerateCSV = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnDeleteOldReports = New System.Windows.Forms.Button()
        Me.btnDeleteAllReports = New System.Windows.Forms.Button()
        Me.txtExpireDays = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbMapProvider = New System.Windows.Forms.ComboBox()
        Me.label8 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnExportData = New System.Windows.Forms.Button()
        Me.btnImportData = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnGenerateKML = New System.Windows.Forms.Button()
        Me.picWorldMap = New System.Windows.Forms.PictureBox()
        Me.lblReportCount = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.picWorldMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select form:"
        '
        'cmbFormName
        '
        Me.cmbFormName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFormName.FormattingEnabled = True
        Me.cmbFormName.Location = New System.Drawing.Point(81, 24)
        Me.cmbFormName.Name = "cmbFormName"
        Me.cmbFormName.Size = New System.Drawing.Size(195, 21)
        Me.cmbFormName.TabIndex = 1
        '
        'btnDisplayMap
        '
        Me.btnDisplayMap.Location = New System.Drawing.Point(25, 307)
        Me.btnDisplayMap.Name = "btnDisplayMap"
        Me.btnDisplayMap.Size = New System.Drawing.Size(104, 29)
        Me.btnDisplayMap.TabIndex = 2
        Me.btnDisplayMap.Text = "Display Map"
        Me.btnDisplayMap.UseVisualStyleBackColor = True
        '
        'btnGenerateCSV
        '
        Me.btnGenerateCSV.Location = New System.Drawing.Point(148, 307)
        Me.btnGenerateCSV.Name = "btnGenerateCSV"
        Me.btnGenerateCSV.Size = New System.Drawing.Size(104, 29)
        Me.btnGenerateCSV.TabIndex = 3
        Me.btnGenerateCSV.Text = "Generate CSV File"
        Me.btnGenerateCSV.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(388, 307)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(104, 29)
        Me.btnClose.TabIndex = 334
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnDeleteOldReports)
        Me.GroupBox1.Controls.Add(Me.btnDeleteAllReports)
        Me.GroupBox1.Controls.Add(Me.txtExpireDays)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 136)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(282, 142)
        Me.GroupBox1.TabIndex = 338
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Form Report Management"
        '
        'btnDeleteOldReports
        '
        Me.btnDeleteOldReports.Location = New System.Drawing.Point(16, 54)
        Me.btnDeleteOldReports.Name = "btnDeleteOldReports"
        Me.btnDeleteOldReports.Size = New System.Drawing.Size(178, 29)
        Me.btnDeleteOldReports.TabIndex = 336
        Me.btnDeleteOldReports.Text = "Delete old reports for this form"
        Me.btnDeleteOldReports.UseVisualStyleBackColor = True
        '
        'btnDeleteAllReports
        '
        Me.btnDeleteAllReports.Location = New System.Drawing.Point(16, 94)
        Me.btnDeleteAllReports.Name = "btnDeleteAllReports"
        Me.btnDeleteAllReports.Size = New System.Drawing.Size(178, 29)
        Me.btnDeleteAllReports.TabIndex = 335
        Me.btnDeleteAllReports.Text = "Delete all reports for this form"
        Me.btnDeleteAllReports.UseVisualStyleBackColor = True
        '
        'txtExpireDays
        '
        Me.txtExpireDays.Location = New System.Drawing.Point(216, 26)
        Me.txtExpireDays.Name = "txtExpireDays"
        Me.txtExpireDays.Size = New System.Drawing.Size(47, 20)
        Me.txtExpireDays.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(198, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Delete reports older than this many days:"
        '
        'cmbMapProvider
        '
        Me.cmbMapProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMapProvider.FormattingEnabled = True
        Me.cmbMapProvider.Items.AddRange(New Object() {"ArcGIS Physical", "ArcGIS Shaded Relief", "ArcGIS Streets", "ArcGIS Terrain", "ArcGIS Topo", "Bing", "Bing Hybrid", "Bing Satellite", "Google", "Google Hybrid", "Google Satellite", "Google Terrain", "Open Cycle", "Open Cycle Transport", "Open Street Map", "Wiki Map", "(Simple map for no Internet)"})
        Me.cmbMapProvider.Location = New System.Drawing.Point(81, 90)
        Me.cmbMapProvider.Name = "cmbMapProvider"
        Me.cmbMapProvider.Size = New System.Drawing.Size(195, 21)
        Me.cmbMapProvider.TabIndex = 340
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(7, 93)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(72, 13)
        Me.label8.TabIndex = 339
        Me.label8.Text = "Map provider:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 59)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(126, 13)
        Me.Label3.TabIndex = 341
        Me.Label3.Text = "Number of stored reports:"
        '
        'btnExportData
        '
        Me.btnExportData.Location = New System.Drawing.Point(19, 26)
        Me.btnExportData.Name = "btnExportData"
        Me.btnExportData.Size = New System.Drawing.Size(136, 29)
        Me.btnExportData.TabIndex = 343
        Me.btnExportData.Text = "Export form data"
        Me.btnExportData.UseVisualStyleBackColor = True
        '
        'btnImportData
        '
        Me.btnImportData.Location = New System.Drawing.Point(19, 67)
        Me.btnImportData.Name = "btnImportData"
        Me.btnImportData.Size = New System.Drawing.Size(136, 29)
        Me.btnImportData.TabIndex = 344
        Me.btnImportData.Text = "Import form data"
        Me.btnImportData.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnImportData)
        Me.GroupBox2.Controls.Add(Me.btnExportData)
        Me.GroupBox2.Location = New System.Drawing.Point(314, 136)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(176, 110)
        Me.GroupBox2.TabIndex = 345
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Export and Import Form Data"
        '
        'btnGenerateKML
        '
        Me.btnGenerateKML.Location = New System.Drawing.Point(270, 307)
        Me.btnGenerateKML.Name = "btnGenerateKML"
        Me.btnGenerateKML.Size = New System.Drawing.Size(104, 29)
        Me.btnGenerateKML.TabIndex = 346
        Me.btnGenerateKML.Text = "Generate KML File"
        Me.btnGenerateKML.UseVisualStyleBackColor = True
        '
        'picWorldMap
        '
        Me.picWorldMap.Image = CType(resources.GetObject("picWorldMap.Image"), System.Drawing.Image)
        Me.picWorldMap.InitialImage = CType(resources.GetObject("picWorldMap.InitialImage"), System.Drawing.Image)
        Me.picWorldMap.Location = New System.Drawing.Point(333, 24)
        Me.picWorldMap.Name = "picWorldMap"
        Me.picWorldMap.Size = New System.Drawing.Size(136, 82)
        Me.picWorldMap.TabIndex = 347
        Me.picWorldMap.TabStop = False
        '
        'lblReportCount
        '
        Me.lblReportCount.AutoSize = True
        Me.lblReportCount.Location = New System.Drawing.Point(140, 59)
        Me.lblReportCount.Name = "lblReportCount"
        Me.lblReportCount.Size = New System.Drawing.Size(0, 13)
        Me.lblReportCount.TabIndex = 348
        '
        'DialogFormDataReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(511, 360)
        Me.Controls.Add(Me.lblReportCount)
        Me.Controls.Add(Me.picWorldMap)
        Me.Controls.Add(Me.btnGenerateKML)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmbMapProvider)
        Me.Controls.Add(Me.label8)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnGenerateCSV)
        Me.Controls.Add(Me.btnDisplayMap)
        Me.Controls.Add(Me.cmbFormName)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogFormDataReport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Maps and CSV/KML Files for Forms"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.picWorldMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents cmbFormName As ComboBox
    Friend WithEvents btnDisplayMap As Button
    Friend WithEvents btnGenerateCSV As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnDeleteOldReports As Button
    Friend WithEvents btnDeleteAllReports As Button
    Friend WithEvents txtExpireDays As TextBox
    Friend WithEvents Label2 As Label
    Private WithEvents cmbMapProvider As ComboBox
    Private WithEvents label8 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents btnExportData As Button
    Friend WithEvents btnImportData As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents btnGenerateKML As Button
    Friend WithEvents picWorldMap As PictureBox
    Friend WithEvents lblReportCount As Label
End Class

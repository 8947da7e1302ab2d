<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DisplayCallHistory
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DisplayCallHistory))
        Me.dgvHistory = New System.Windows.Forms.DataGridView()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTotalConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumSuccessful = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUnsuccessful = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBias = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastCall = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastSuccess = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastUnsuccessful = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        CType(Me.dgvHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvHistory
        '
        Me.dgvHistory.AllowUserToAddRows = False
        Me.dgvHistory.AllowUserToDeleteRows = False
        Me.dgvHistory.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvHistory.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCallsign, Me.colTotalConnections, Me.colNumSuccessful, Me.colUnsuccessful, Me.colSNR, Me.colBias, Me.colLastCall, Me.colLastSuccess, Me.colLastUnsuccessful})
        Me.dgvHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvHistory.Location = New System.Drawing.Point(0, 0)
        Me.dgvHistory.MultiSelect = False
        Me.dgvHistory.Name = "dgvHistory"
        Me.dgvHistory.ReadOnly = True
        Me.dgvHistory.RowHeadersVisible = False
        Me.dgvHistory.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvHistory.Size = New System.Drawing.Size(867, 385)
        Me.dgvHistory.TabIndex = 1
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "SOLRITRA Channel"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 136
        '
        'colTotalConnections
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle1.Format = "N0"
        DataGridViewCellStyle1.NullValue = "0"
        Me.colTotalConnections.DefaultCellStyle = DataGridViewCellStyle1
        Me.colTotalConnections.HeaderText = "# Calls"
        Me.colTotalConnections.Name = "colTotalConnections"
        Me.colTotalConnections.ReadOnly = True
        Me.colTotalConnections.Width = 70
        '
        'colNumSuccessful
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.Format = "N0"
        DataGridViewCellStyle2.NullValue = "0"
        Me.colNumSuccessful.DefaultCellStyle = DataGridViewCellStyle2
        Me.colNumSuccessful.HeaderText = "# Successful"
        Me.colNumSuccessful.Name = "colNumSuccessful"
        Me.colNumSuccessful.ReadOnly = True
        Me.colNumSuccessful.Width = 75
        '
        'colUnsuccessful
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle3.Format = "N0"
        DataGridViewCellStyle3.NullValue = "0"
        Me.colUnsuccessful.DefaultCellStyle = DataGridViewCellStyle3
        Me.colUnsuccessful.HeaderText = "# Fails"
        Me.colUnsuccessful.Name = "colUnsuccessful"
        Me.colUnsuccessful.ReadOnly = True
        Me.colUnsuccessful.Width = 70
        '
        'colSNR
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colSNR.DefaultCellStyle = DataGridViewCellStyle4
        Me.colSNR.HeaderText = "Vara SNR"
        Me.colSNR.Name = "colSNR"
        Me.colSNR.ReadOnly = True
        Me.colSNR.Width = 80
        '
        'colBias
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle5.Format = "N0"
        DataGridViewCellStyle5.NullValue = "0"
        Me.colBias.DefaultCellStyle = DataGridViewCellStyle5
        Me.colBias.HeaderText = "Propagation bias"
        Me.colBias.Name = "colBias"
        Me.colBias.ReadOnly = True
        Me.colBias.Width = 115
        '
        'colLastCall
        '
        Me.colLastCall.HeaderText = "Last call"
        Me.colLastCall.Name = "colLastCall"
        Me.colLastCall.ReadOnly = True
        '
        'colLastSuccess
        '
        Me.colLastSuccess.HeaderText = "Last success"
        Me.colLastSuccess.Name = "colLastSuccess"
        Me.colLastSuccess.ReadOnly = True
        '
        'colLastUnsuccessful
        '
        Me.colLastUnsuccessful.HeaderText = "Last fail"
        Me.colLastUnsuccessful.Name = "colLastUnsuccessful"
        Me.colLastUnsuccessful.ReadOnly = True
        '
        'DisplayCallHistory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(867, 385)
        Me.Controls.Add(Me.dgvHistory)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DisplayCallHistory"
        Me.Text = "Call History"
        CType(Me.dgvHistory, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvHistory As System.Windows.Forms.DataGridView
    Friend WithEvents tmrStart As System.Windows.Forms.Timer
    Friend WithEvents colCallsign As DataGridViewTextBoxColumn
    Friend WithEvents colTotalConnections As DataGridViewTextBoxColumn
    Friend WithEvents colNumSuccessful As DataGridViewTextBoxColumn
    Friend WithEvents colUnsuccessful As DataGridViewTextBoxColumn
    Friend WithEvents colSNR As DataGridViewTextBoxColumn
    Friend WithEvents colBias As DataGridViewTextBoxColumn
    Friend WithEvents colLastCall As DataGridViewTextBoxColumn
    Friend WithEvents colLastSuccess As DataGridViewTextBoxColumn
    Friend WithEvents colLastUnsuccessful As DataGridViewTextBoxColumn
End Class

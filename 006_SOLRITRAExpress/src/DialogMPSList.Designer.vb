<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogMPSList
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
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogMPSList))
        Me.grdMPSlist = New System.Windows.Forms.DataGridView()
        Me.txtCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumUsers = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colModes = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRange = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBearing = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.btnCancelMiddle = New System.Windows.Forms.Button()
        CType(Me.grdMPSlist, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdMPSlist
        '
        Me.grdMPSlist.AllowUserToAddRows = False
        Me.grdMPSlist.AllowUserToDeleteRows = False
        Me.grdMPSlist.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdMPSlist.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMPSlist.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.txtCallsign, Me.colNumUsers, Me.colModes, Me.colRange, Me.colBearing})
        Me.grdMPSlist.Location = New System.Drawing.Point(23, 21)
        Me.grdMPSlist.MultiSelect = False
        Me.grdMPSlist.Name = "grdMPSlist"
        Me.grdMPSlist.ReadOnly = True
        Me.grdMPSlist.RowHeadersVisible = False
        Me.grdMPSlist.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdMPSlist.Size = New System.Drawing.Size(392, 268)
        Me.grdMPSlist.TabIndex = 0
        '
        'txtCallsign
        '
        Me.txtCallsign.FillWeight = 110.0!
        Me.txtCallsign.HeaderText = "Callsign"
        Me.txtCallsign.Name = "txtCallsign"
        Me.txtCallsign.ReadOnly = True
        '
        'colNumUsers
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colNumUsers.DefaultCellStyle = DataGridViewCellStyle1
        Me.colNumUsers.HeaderText = "# Users"
        Me.colNumUsers.Name = "colNumUsers"
        Me.colNumUsers.ReadOnly = True
        Me.colNumUsers.Width = 70
        '
        'colModes
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.colModes.DefaultCellStyle = DataGridViewCellStyle2
        Me.colModes.HeaderText = "Modes"
        Me.colModes.Name = "colModes"
        Me.colModes.ReadOnly = True
        Me.colModes.Width = 50
        '
        'colRange
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colRange.DefaultCellStyle = DataGridViewCellStyle3
        Me.colRange.HeaderText = "Range (km)"
        Me.colRange.Name = "colRange"
        Me.colRange.ReadOnly = True
        Me.colRange.Width = 85
        '
        'colBearing
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colBearing.DefaultCellStyle = DataGridViewCellStyle4
        Me.colBearing.HeaderText = "Bearing"
        Me.colBearing.Name = "colBearing"
        Me.colBearing.ReadOnly = True
        Me.colBearing.Width = 65
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(246, 305)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(108, 30)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Cancel"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(88, 305)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(108, 30)
        Me.btnSelect.TabIndex = 2
        Me.btnSelect.Text = "Select"
        Me.btnSelect.UseVisualStyleBackColor = True
        '
        'btnCancelMiddle
        '
        Me.btnCancelMiddle.Location = New System.Drawing.Point(167, 306)
        Me.btnCancelMiddle.Name = "btnCancelMiddle"
        Me.btnCancelMiddle.Size = New System.Drawing.Size(108, 30)
        Me.btnCancelMiddle.TabIndex = 3
        Me.btnCancelMiddle.Text = "Close"
        Me.btnCancelMiddle.UseVisualStyleBackColor = True
        '
        'DialogMPSList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(445, 347)
        Me.Controls.Add(Me.btnCancelMiddle)
        Me.Controls.Add(Me.btnSelect)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.grdMPSlist)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogMPSList"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Message Pickup Stations"
        CType(Me.grdMPSlist, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grdMPSlist As DataGridView
    Friend WithEvents btnClose As Button
    Friend WithEvents txtCallsign As DataGridViewTextBoxColumn
    Friend WithEvents colNumUsers As DataGridViewTextBoxColumn
    Friend WithEvents colModes As DataGridViewTextBoxColumn
    Friend WithEvents colRange As DataGridViewTextBoxColumn
    Friend WithEvents colBearing As DataGridViewTextBoxColumn
    Friend WithEvents btnSelect As Button
    Friend WithEvents btnCancelMiddle As Button
End Class

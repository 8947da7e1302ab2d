<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectSummaryFields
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectSummaryFields))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuSelectAllFields = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectNonText = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.txtCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.grdFields = New System.Windows.Forms.DataGridView()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.colSelect = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MenuStrip1.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        CType(Me.grdFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelectAllFields, Me.mnuSelectNonText, Me.mnuClearAll})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(469, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "TopMenu"
        '
        'mnuSelectAllFields
        '
        Me.mnuSelectAllFields.Name = "mnuSelectAllFields"
        Me.mnuSelectAllFields.Size = New System.Drawing.Size(96, 20)
        Me.mnuSelectAllFields.Text = "Select all fields"
        '
        'mnuSelectNonText
        '
        Me.mnuSelectNonText.Name = "mnuSelectNonText"
        Me.mnuSelectNonText.Size = New System.Drawing.Size(238, 20)
        Me.mnuSelectNonText.Text = "Select multiple-choice and numeric fields"
        '
        'mnuClearAll
        '
        Me.mnuClearAll.Name = "mnuClearAll"
        Me.mnuClearAll.Size = New System.Drawing.Size(116, 20)
        Me.mnuClearAll.Text = "Clear all selections"
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.txtCancel)
        Me.pnlBottom.Controls.Add(Me.btnSave)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 346)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(469, 48)
        Me.pnlBottom.TabIndex = 1
        '
        'txtCancel
        '
        Me.txtCancel.Location = New System.Drawing.Point(285, 10)
        Me.txtCancel.Name = "txtCancel"
        Me.txtCancel.Size = New System.Drawing.Size(80, 28)
        Me.txtCancel.TabIndex = 1
        Me.txtCancel.Text = "Cancel"
        Me.txtCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(122, 10)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(80, 28)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'grdFields
        '
        Me.grdFields.AllowUserToAddRows = False
        Me.grdFields.AllowUserToDeleteRows = False
        Me.grdFields.AllowUserToResizeRows = False
        Me.grdFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colSelect, Me.colName})
        Me.grdFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdFields.Location = New System.Drawing.Point(0, 24)
        Me.grdFields.Name = "grdFields"
        Me.grdFields.ReadOnly = True
        Me.grdFields.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdFields.RowHeadersVisible = False
        Me.grdFields.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grdFields.Size = New System.Drawing.Size(469, 322)
        Me.grdFields.TabIndex = 2
        '
        'tmrStartup
        '
        '
        'colSelect
        '
        Me.colSelect.HeaderText = "Select"
        Me.colSelect.Name = "colSelect"
        Me.colSelect.ReadOnly = True
        Me.colSelect.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colSelect.Width = 50
        '
        'colName
        '
        Me.colName.HeaderText = "Field Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 397
        '
        'SelectSummaryFields
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(469, 394)
        Me.Controls.Add(Me.grdFields)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "SelectSummaryFields"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Fields to Include in Summary"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        CType(Me.grdFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents mnuSelectAllFields As ToolStripMenuItem
    Friend WithEvents mnuClearAll As ToolStripMenuItem
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents txtCancel As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents grdFields As DataGridView
    Friend WithEvents tmrStartup As Timer
    Friend WithEvents mnuSelectNonText As ToolStripMenuItem
    Friend WithEvents colSelect As DataGridViewCheckBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
End Class

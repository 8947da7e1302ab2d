<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogListOfSenders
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogListOfSenders))
        Me.mnuListOfSenders = New System.Windows.Forms.MenuStrip()
        Me.mnuSelectSender = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCancel = New System.Windows.Forms.ToolStripMenuItem()
        Me.dgvSenders = New System.Windows.Forms.DataGridView()
        Me.colSender = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuListOfSenders.SuspendLayout()
        CType(Me.dgvSenders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuListOfSenders
        '
        Me.mnuListOfSenders.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelectSender, Me.mnuCancel})
        Me.mnuListOfSenders.Location = New System.Drawing.Point(0, 0)
        Me.mnuListOfSenders.Name = "mnuListOfSenders"
        Me.mnuListOfSenders.Size = New System.Drawing.Size(340, 24)
        Me.mnuListOfSenders.TabIndex = 1
        Me.mnuListOfSenders.Text = "MenuStrip1"
        '
        'mnuSelectSender
        '
        Me.mnuSelectSender.Name = "mnuSelectSender"
        Me.mnuSelectSender.Size = New System.Drawing.Size(90, 20)
        Me.mnuSelectSender.Text = "Select-sender"
        '
        'mnuCancel
        '
        Me.mnuCancel.Name = "mnuCancel"
        Me.mnuCancel.Size = New System.Drawing.Size(55, 20)
        Me.mnuCancel.Text = "Cancel"
        '
        'dgvSenders
        '
        Me.dgvSenders.AllowUserToAddRows = False
        Me.dgvSenders.AllowUserToDeleteRows = False
        Me.dgvSenders.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSenders.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colSender, Me.colDate})
        Me.dgvSenders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSenders.Location = New System.Drawing.Point(0, 24)
        Me.dgvSenders.MultiSelect = False
        Me.dgvSenders.Name = "dgvSenders"
        Me.dgvSenders.ReadOnly = True
        Me.dgvSenders.RowHeadersVisible = False
        Me.dgvSenders.Size = New System.Drawing.Size(340, 237)
        Me.dgvSenders.TabIndex = 2
        '
        'colSender
        '
        Me.colSender.HeaderText = "Sender"
        Me.colSender.Name = "colSender"
        Me.colSender.ReadOnly = True
        Me.colSender.Width = 200
        '
        'colDate
        '
        Me.colDate.HeaderText = "Date"
        Me.colDate.Name = "colDate"
        Me.colDate.ReadOnly = True
        Me.colDate.Width = 120
        '
        'DialogListOfSenders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(340, 261)
        Me.Controls.Add(Me.dgvSenders)
        Me.Controls.Add(Me.mnuListOfSenders)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuListOfSenders
        Me.MaximizeBox = False
        Me.Name = "DialogListOfSenders"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "List of Senders"
        Me.mnuListOfSenders.ResumeLayout(False)
        Me.mnuListOfSenders.PerformLayout()
        CType(Me.dgvSenders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents mnuListOfSenders As MenuStrip
    Friend WithEvents mnuSelectSender As ToolStripMenuItem
    Friend WithEvents mnuCancel As ToolStripMenuItem
    Friend WithEvents dgvSenders As DataGridView
    Friend WithEvents colSender As DataGridViewTextBoxColumn
    Friend WithEvents colDate As DataGridViewTextBoxColumn
End Class

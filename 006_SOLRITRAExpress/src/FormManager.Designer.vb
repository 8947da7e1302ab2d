<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormManager))
        Me.FormMenuStrip = New System.Windows.Forms.MenuStrip()
        Me.mnuSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tvForms = New System.Windows.Forms.TreeView()
        Me.FormMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'FormMenuStrip
        '
        Me.FormMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelect, Me.mnuClose, Me.mnuAdd, Me.mnuRemove, Me.mnuEdit})
        Me.FormMenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.FormMenuStrip.Name = "FormMenuStrip"
        Me.FormMenuStrip.Size = New System.Drawing.Size(388, 24)
        Me.FormMenuStrip.TabIndex = 0
        Me.FormMenuStrip.Text = "MenuStrip1"
        '
        'mnuSelect
        '
        Me.mnuSelect.Name = "mnuSelect"
        Me.mnuSelect.Size = New System.Drawing.Size(50, 20)
        Me.mnuSelect.Text = "Select"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(48, 20)
        Me.mnuClose.Text = "Close"
        '
        'mnuAdd
        '
        Me.mnuAdd.Name = "mnuAdd"
        Me.mnuAdd.Size = New System.Drawing.Size(41, 20)
        Me.mnuAdd.Text = "Add"
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(62, 20)
        Me.mnuRemove.Text = "Remove"
        '
        'mnuEdit
        '
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(39, 20)
        Me.mnuEdit.Text = "Edit"
        '
        'tvForms
        '
        Me.tvForms.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvForms.Location = New System.Drawing.Point(0, 24)
        Me.tvForms.Name = "tvForms"
        Me.tvForms.Size = New System.Drawing.Size(388, 454)
        Me.tvForms.TabIndex = 1
        '
        'FormManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(388, 478)
        Me.Controls.Add(Me.tvForms)
        Me.Controls.Add(Me.FormMenuStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.FormMenuStrip
        Me.MaximizeBox = False
        Me.Name = "FormManager"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Manage HTML Forms"
        Me.FormMenuStrip.ResumeLayout(False)
        Me.FormMenuStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FormMenuStrip As MenuStrip
    Friend WithEvents mnuClose As ToolStripMenuItem
    Friend WithEvents mnuAdd As ToolStripMenuItem
    Friend WithEvents mnuRemove As ToolStripMenuItem
    Friend WithEvents mnuEdit As ToolStripMenuItem
    Friend WithEvents mnuSelect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tvForms As TreeView
End Class

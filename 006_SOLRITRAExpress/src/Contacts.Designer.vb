<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Contacts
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Contacts))
        Me.mnuContacts = New System.Windows.Forms.MenuStrip()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportContacts = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExportContacts = New System.Windows.Forms.ToolStripMenuItem()
        Me.lstContacts = New System.Windows.Forms.ListView()
        Me.mnuContacts.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuContacts
        '
        Me.mnuContacts.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuAdd, Me.mnuRemove, Me.mnuEdit, Me.mnuImportExport})
        Me.mnuContacts.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuContacts.Location = New System.Drawing.Point(0, 0)
        Me.mnuContacts.Name = "mnuContacts"
        Me.mnuContacts.Size = New System.Drawing.Size(851, 23)
        Me.mnuContacts.TabIndex = 0
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(48, 19)
        Me.mnuClose.Text = "Close"
        '
        'mnuAdd
        '
        Me.mnuAdd.Name = "mnuAdd"
        Me.mnuAdd.Size = New System.Drawing.Size(41, 19)
        Me.mnuAdd.Text = "Add"
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(62, 19)
        Me.mnuRemove.Text = "Remove"
        '
        'mnuEdit
        '
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(39, 19)
        Me.mnuEdit.Text = "Edit"
        '
        'mnuImportExport
        '
        Me.mnuImportExport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuImportContacts, Me.mnuExportContacts})
        Me.mnuImportExport.Name = "mnuImportExport"
        Me.mnuImportExport.Size = New System.Drawing.Size(94, 19)
        Me.mnuImportExport.Text = "Import/Export"
        '
        'mnuImportContacts
        '
        Me.mnuImportContacts.Name = "mnuImportContacts"
        Me.mnuImportContacts.Size = New System.Drawing.Size(206, 22)
        Me.mnuImportContacts.Text = "Import contacts from file"
        '
        'mnuExportContacts
        '
        Me.mnuExportContacts.Name = "mnuExportContacts"
        Me.mnuExportContacts.Size = New System.Drawing.Size(206, 22)
        Me.mnuExportContacts.Text = "Export contacts to file"
        '
        'lstContacts
        '
        Me.lstContacts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstContacts.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstContacts.FullRowSelect = True
        Me.lstContacts.GridLines = True
        Me.lstContacts.HideSelection = False
        Me.lstContacts.Location = New System.Drawing.Point(0, 23)
        Me.lstContacts.Name = "lstContacts"
        Me.lstContacts.Size = New System.Drawing.Size(851, 373)
        Me.lstContacts.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lstContacts.TabIndex = 1
        Me.lstContacts.UseCompatibleStateImageBehavior = False
        Me.lstContacts.View = System.Windows.Forms.View.Details
        '
        'Contacts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(851, 396)
        Me.Controls.Add(Me.lstContacts)
        Me.Controls.Add(Me.mnuContacts)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuContacts
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Contacts"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Contacts Editor"
        Me.mnuContacts.ResumeLayout(False)
        Me.mnuContacts.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents mnuContacts As MenuStrip
    Friend WithEvents mnuClose As ToolStripMenuItem
    Friend WithEvents mnuAdd As ToolStripMenuItem
    Friend WithEvents mnuRemove As ToolStripMenuItem
    Friend WithEvents mnuImportExport As ToolStripMenuItem
    Friend WithEvents mnuImportContacts As ToolStripMenuItem
    Friend WithEvents mnuExportContacts As ToolStripMenuItem
    Friend WithEvents lstContacts As ListView
    Friend WithEvents mnuEdit As ToolStripMenuItem
End Class

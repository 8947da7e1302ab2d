<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MessageReader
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MessageReader))
        Me.mnuMessageReader = New System.Windows.Forms.MenuStrip()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewAttachments = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReply = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReplyAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAcknowledge = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForward = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtMessageReader = New System.Windows.Forms.TextBox()
        Me.mnuMessageReader.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMessageReader
        '
        Me.mnuMessageReader.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuPrint, Me.mnuViewAttachments, Me.mnuReply, Me.mnuReplyAll, Me.mnuAcknowledge, Me.mnuForward, Me.mnuDelete})
        Me.mnuMessageReader.Location = New System.Drawing.Point(0, 0)
        Me.mnuMessageReader.Name = "mnuMessageReader"
        Me.mnuMessageReader.Size = New System.Drawing.Size(817, 24)
        Me.mnuMessageReader.TabIndex = 0
        Me.mnuMessageReader.Text = "MenuStrip1"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(48, 20)
        Me.mnuClose.Text = "Close"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(44, 20)
        Me.mnuPrint.Text = "Print"
        '
        'mnuViewAttachments
        '
        Me.mnuViewAttachments.Name = "mnuViewAttachments"
        Me.mnuViewAttachments.Size = New System.Drawing.Size(115, 20)
        Me.mnuViewAttachments.Text = "View Attachments"
        '
        'mnuReply
        '
        Me.mnuReply.Name = "mnuReply"
        Me.mnuReply.Size = New System.Drawing.Size(48, 20)
        Me.mnuReply.Text = "Reply"
        '
        'mnuReplyAll
        '
        Me.mnuReplyAll.Name = "mnuReplyAll"
        Me.mnuReplyAll.Size = New System.Drawing.Size(65, 20)
        Me.mnuReplyAll.Text = "Reply All"
        '
        'mnuAcknowledge
        '
        Me.mnuAcknowledge.Name = "mnuAcknowledge"
        Me.mnuAcknowledge.Size = New System.Drawing.Size(91, 20)
        Me.mnuAcknowledge.Text = "Acknowledge"
        '
        'mnuForward
        '
        Me.mnuForward.Name = "mnuForward"
        Me.mnuForward.Size = New System.Drawing.Size(62, 20)
        Me.mnuForward.Text = "Forward"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(52, 20)
        Me.mnuDelete.Text = "Delete"
        '
        'txtMessageReader
        '
        Me.txtMessageReader.BackColor = System.Drawing.SystemColors.Window
        Me.txtMessageReader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessageReader.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMessageReader.Location = New System.Drawing.Point(0, 24)
        Me.txtMessageReader.MaxLength = 100000
        Me.txtMessageReader.Multiline = True
        Me.txtMessageReader.Name = "txtMessageReader"
        Me.txtMessageReader.ReadOnly = True
        Me.txtMessageReader.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMessageReader.Size = New System.Drawing.Size(817, 527)
        Me.txtMessageReader.TabIndex = 1
        '
        'MessageReader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(817, 551)
        Me.Controls.Add(Me.txtMessageReader)
        Me.Controls.Add(Me.mnuMessageReader)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMessageReader
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MessageReader"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Message Reader"
        Me.mnuMessageReader.ResumeLayout(False)
        Me.mnuMessageReader.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMessageReader As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtMessageReader As System.Windows.Forms.TextBox
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewAttachments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAcknowledge As System.Windows.Forms.ToolStripMenuItem

End Class

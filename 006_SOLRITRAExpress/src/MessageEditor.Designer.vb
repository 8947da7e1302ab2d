<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MessageEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MessageEditor))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnSetDefaults = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbRouteType = New System.Windows.Forms.ComboBox()
        Me.chkRequestReadAck = New System.Windows.Forms.CheckBox()
        Me.cmbSender = New System.Windows.Forms.ComboBox()
        Me.btnAttachments = New System.Windows.Forms.Button()
        Me.txtAttachments = New System.Windows.Forms.TextBox()
        Me.btnCc = New System.Windows.Forms.Button()
        Me.btnTo = New System.Windows.Forms.Button()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.txtCcAddresses = New System.Windows.Forms.TextBox()
        Me.txtToAddresses = New System.Windows.Forms.TextBox()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMessageBody = New System.Windows.Forms.TextBox()
        Me.mnuMessageEditor = New System.Windows.Forms.MenuStrip()
        Me.mnuPost = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTempate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteTemplate1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteTemplate2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteTemplate3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteTemplate4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachments = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpellCheck = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSenders = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrafts = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.MainStatusStrip = New System.Windows.Forms.StatusStrip()
        Me.lblEditStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout()
        Me.mnuMessageEditor.SuspendLayout()
        Me.MainStatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.btnSetDefaults)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.cmbRouteType)
        Me.Panel1.Controls.Add(Me.chkRequestReadAck)
        Me.Panel1.Controls.Add(Me.cmbSender)
        Me.Panel1.Controls.Add(Me.btnAttachments)
        Me.Panel1.Controls.Add(Me.txtAttachments)
        Me.Panel1.Controls.Add(Me.btnCc)
        Me.Panel1.Controls.Add(Me.btnTo)
        Me.Panel1.Controls.Add(Me.txtSubject)
        Me.Panel1.Controls.Add(Me.txtCcAddresses)
        Me.Panel1.Controls.Add(Me.txtToAddresses)
        Me.Panel1.Controls.Add(Me.lblSubject)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 24)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(838, 139)
        Me.Panel1.TabIndex = 1
        '
        'btnSetDefaults
        '
        Me.btnSetDefaults.Location = New System.Drawing.Point(541, 6)
        Me.btnSetDefaults.Name = "btnSetDefaults"
        Me.btnSetDefaults.Size = New System.Drawing.Size(85, 21)
        Me.btnSetDefaults.TabIndex = 16
        Me.btnSetDefaults.Text = "Set Defaults"
        Me.btnSetDefaults.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(196, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(49, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Send as:"
        '
        'cmbRouteType
        '
        Me.cmbRouteType.AutoCompleteCustomSource.AddRange(New String() {"Either", "Conventional", "Radio-only"})
        Me.cmbRouteType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRouteType.FormattingEnabled = True
        Me.cmbRouteType.Items.AddRange(New Object() {"Tortatra Message", "Radio-Only Message", "Post Office Message", "Peer-to-Peer Message"})
        Me.cmbRouteType.Location = New System.Drawing.Point(245, 6)
        Me.cmbRouteType.Name = "cmbRouteType"
        Me.cmbRouteType.Size = New System.Drawing.Size(132, 21)
        Me.cmbRouteType.TabIndex = 14
        '
        'chkRequestReadAck
        '
        Me.chkRequestReadAck.AutoSize = True
        Me.chkRequestReadAck.Location = New System.Drawing.Point(392, 10)
        Me.chkRequestReadAck.Name = "chkRequestReadAck"
        Me.chkRequestReadAck.Size = New System.Drawing.Size(146, 17)
        Me.chkRequestReadAck.TabIndex = 13
        Me.chkRequestReadAck.Text = "Request message receipt"
        Me.chkRequestReadAck.UseVisualStyleBackColor = True
        '
        'cmbSender
        '
        Me.cmbSender.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSender.FormattingEnabled = True
        Me.cmbSender.Location = New System.Drawing.Point(61, 6)
        Me.cmbSender.Name = "cmbSender"
        Me.cmbSender.Size = New System.Drawing.Size(119, 21)
        Me.cmbSender.TabIndex = 10
        '
        'btnAttachments
        '
        Me.btnAttachments.Location = New System.Drawing.Point(12, 106)
        Me.btnAttachments.Name = "btnAttachments"
        Me.btnAttachments.Size = New System.Drawing.Size(55, 22)
        Me.btnAttachments.TabIndex = 7
        Me.btnAttachments.TabStop = False
        Me.btnAttachments.Text = "&Attach:"
        Me.btnAttachments.UseVisualStyleBackColor = True
        '
        'txtAttachments
        '
        Me.txtAttachments.Location = New System.Drawing.Point(73, 106)
        Me.txtAttachments.Name = "txtAttachments"
        Me.txtAttachments.ReadOnly = True
        Me.txtAttachments.Size = New System.Drawing.Size(541, 22)
        Me.txtAttachments.TabIndex = 8
        Me.txtAttachments.TabStop = False
        '
        'btnCc
        '
        Me.btnCc.Location = New System.Drawing.Point(12, 56)
        Me.btnCc.Name = "btnCc"
        Me.btnCc.Size = New System.Drawing.Size(55, 22)
        Me.btnCc.TabIndex = 5
        Me.btnCc.TabStop = False
        Me.btnCc.Text = "&Cc:"
        Me.btnCc.UseVisualStyleBackColor = True
        '
        'btnTo
        '
        Me.btnTo.Location = New System.Drawing.Point(12, 32)
        Me.btnTo.Name = "btnTo"
        Me.btnTo.Size = New System.Drawing.Size(55, 22)
        Me.btnTo.TabIndex = 4
        Me.btnTo.TabStop = False
        Me.btnTo.Text = "&To:"
        Me.btnTo.UseVisualStyleBackColor = True
        '
        'txtSubject
        '
        Me.txtSubject.AcceptsTab = True
        Me.txtSubject.Location = New System.Drawing.Point(73, 80)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(541, 22)
        Me.txtSubject.TabIndex = 2
        '
        'txtCcAddresses
        '
        Me.txtCcAddresses.Location = New System.Drawing.Point(73, 56)
        Me.txtCcAddresses.Name = "txtCcAddresses"
        Me.txtCcAddresses.Size = New System.Drawing.Size(541, 22)
        Me.txtCcAddresses.TabIndex = 1
        '
        'txtToAddresses
        '
        Me.txtToAddresses.Location = New System.Drawing.Point(73, 32)
        Me.txtToAddresses.Name = "txtToAddresses"
        Me.txtToAddresses.Size = New System.Drawing.Size(541, 22)
        Me.txtToAddresses.TabIndex = 0
        '
        'lblSubject
        '
        Me.lblSubject.Location = New System.Drawing.Point(12, 83)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(55, 13)
        Me.lblSubject.TabIndex = 6
        Me.lblSubject.Text = "Subject:"
        Me.lblSubject.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "From:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtMessageBody
        '
        Me.txtMessageBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessageBody.Location = New System.Drawing.Point(0, 163)
        Me.txtMessageBody.MaxLength = 65536
        Me.txtMessageBody.Multiline = True
        Me.txtMessageBody.Name = "txtMessageBody"
        Me.txtMessageBody.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMessageBody.Size = New System.Drawing.Size(838, 277)
        Me.txtMessageBody.TabIndex = 3
        '
        'mnuMessageEditor
        '
        Me.mnuMessageEditor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPost, Me.mnuTempate, Me.mnuFavoriteTemplate1, Me.mnuFavoriteTemplate2, Me.mnuFavoriteTemplate3, Me.mnuFavoriteTemplate4, Me.mnuAttachments, Me.mnuSpellCheck, Me.mnuSenders, Me.mnuDrafts, Me.mnuClose})
        Me.mnuMessageEditor.Location = New System.Drawing.Point(0, 0)
        Me.mnuMessageEditor.Name = "mnuMessageEditor"
        Me.mnuMessageEditor.Size = New System.Drawing.Size(838, 24)
        Me.mnuMessageEditor.TabIndex = 11
        Me.mnuMessageEditor.Text = "MenuStrip1"
        '
        'mnuPost
        '
        Me.mnuPost.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuPost.Name = "mnuPost"
        Me.mnuPost.Size = New System.Drawing.Size(103, 20)
        Me.mnuPost.Text = "Post to Outbox"
        '
        'mnuTempate
        '
        Me.mnuTempate.Name = "mnuTempate"
        Me.mnuTempate.Size = New System.Drawing.Size(101, 20)
        Me.mnuTempate.Text = "Select Template"
        '
        'mnuFavoriteTemplate1
        '
        Me.mnuFavoriteTemplate1.Name = "mnuFavoriteTemplate1"
        Me.mnuFavoriteTemplate1.Size = New System.Drawing.Size(67, 20)
        Me.mnuFavoriteTemplate1.Text = "Favorite1"
        Me.mnuFavoriteTemplate1.Visible = False
        '
        'mnuFavoriteTemplate2
        '
        Me.mnuFavoriteTemplate2.Name = "mnuFavoriteTemplate2"
        Me.mnuFavoriteTemplate2.Size = New System.Drawing.Size(67, 20)
        Me.mnuFavoriteTemplate2.Text = "Favorite2"
        Me.mnuFavoriteTemplate2.Visible = False
        '
        'mnuFavoriteTemplate3
        '
        Me.mnuFavoriteTemplate3.Name = "mnuFavoriteTemplate3"
        Me.mnuFavoriteTemplate3.Size = New System.Drawing.Size(67, 20)
        Me.mnuFavoriteTemplate3.Text = "Favorite3"
        Me.mnuFavoriteTemplate3.Visible = False
        '
        'mnuFavoriteTemplate4
        '
        Me.mnuFavoriteTemplate4.Name = "mnuFavoriteTemplate4"
        Me.mnuFavoriteTemplate4.Size = New System.Drawing.Size(67, 20)
        Me.mnuFavoriteTemplate4.Text = "Favorite4"
        Me.mnuFavoriteTemplate4.Visible = False
        '
        'mnuAttachments
        '
        Me.mnuAttachments.Name = "mnuAttachments"
        Me.mnuAttachments.Size = New System.Drawing.Size(87, 20)
        Me.mnuAttachments.Text = "Attachments"
        '
        'mnuSpellCheck
        '
        Me.mnuSpellCheck.Name = "mnuSpellCheck"
        Me.mnuSpellCheck.Size = New System.Drawing.Size(80, 20)
        Me.mnuSpellCheck.Text = "Spell Check"
        '
        'mnuSenders
        '
        Me.mnuSenders.Name = "mnuSenders"
        Me.mnuSenders.Size = New System.Drawing.Size(60, 20)
        Me.mnuSenders.Text = "Senders"
        '
        'mnuDrafts
        '
        Me.mnuDrafts.Name = "mnuDrafts"
        Me.mnuDrafts.Size = New System.Drawing.Size(90, 20)
        Me.mnuDrafts.Text = "Save in Drafts"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(48, 20)
        Me.mnuClose.Text = "Close"
        '
        'MainStatusStrip
        '
        Me.MainStatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblEditStatus})
        Me.MainStatusStrip.Location = New System.Drawing.Point(0, 440)
        Me.MainStatusStrip.Name = "MainStatusStrip"
        Me.MainStatusStrip.Size = New System.Drawing.Size(838, 22)
        Me.MainStatusStrip.TabIndex = 12
        '
        'lblEditStatus
        '
        Me.lblEditStatus.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEditStatus.LinkColor = System.Drawing.Color.Red
        Me.lblEditStatus.Name = "lblEditStatus"
        Me.lblEditStatus.Size = New System.Drawing.Size(0, 17)
        '
        'Timer1
        '
        '
        'MessageEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(838, 462)
        Me.Controls.Add(Me.txtMessageBody)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.mnuMessageEditor)
        Me.Controls.Add(Me.MainStatusStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMessageEditor
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(283, 226)
        Me.Name = "MessageEditor"
        Me.Text = " Message Editor"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.mnuMessageEditor.ResumeLayout(False)
        Me.mnuMessageEditor.PerformLayout()
        Me.MainStatusStrip.ResumeLayout(False)
        Me.MainStatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnTo As System.Windows.Forms.Button
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents txtCcAddresses As System.Windows.Forms.TextBox
    Friend WithEvents txtToAddresses As System.Windows.Forms.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMessageBody As System.Windows.Forms.TextBox
    Friend WithEvents btnCc As System.Windows.Forms.Button
    Friend WithEvents btnAttachments As System.Windows.Forms.Button
    Friend WithEvents txtAttachments As System.Windows.Forms.TextBox
    Friend WithEvents mnuMessageEditor As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPost As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAttachments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDrafts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbSender As System.Windows.Forms.ComboBox
    Friend WithEvents mnuTempate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkRequestReadAck As System.Windows.Forms.CheckBox
    Friend WithEvents mnuSpellCheck As ToolStripMenuItem
    Friend WithEvents mnuFavoriteTemplate1 As ToolStripMenuItem
    Friend WithEvents mnuFavoriteTemplate2 As ToolStripMenuItem
    Friend WithEvents mnuFavoriteTemplate3 As ToolStripMenuItem
    Friend WithEvents mnuSenders As ToolStripMenuItem
    Friend WithEvents mnuFavoriteTemplate4 As ToolStripMenuItem
    Friend WithEvents Label2 As Label
    Protected WithEvents btnSetDefaults As Button
    Protected WithEvents cmbRouteType As ComboBox
    Friend WithEvents MainStatusStrip As StatusStrip
    Friend WithEvents lblEditStatus As ToolStripStatusLabel
    Friend WithEvents Timer1 As Timer
End Class

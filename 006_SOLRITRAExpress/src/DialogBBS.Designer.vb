<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DialogBBS
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogBBS))
        Me.cmbKnownBBS = New System.Windows.Forms.ComboBox()
        Me.btnRemoveBBS = New System.Windows.Forms.Button()
        Me.btnRequestNewBBS = New System.Windows.Forms.Button()
        Me.treeBBS = New System.Windows.Forms.TreeView()
        Me.txtMessageDisplay = New System.Windows.Forms.TextBox()
        Me.btnAddTopic = New System.Windows.Forms.Button()
        Me.btnRemoveTopic = New System.Windows.Forms.Button()
        Me.btnRenameTopic = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.btnRemoveMessage = New System.Windows.Forms.Button()
        Me.btnReplaceMessage = New System.Windows.Forms.Button()
        Me.btnPostRequests = New System.Windows.Forms.Button()
        Me.btnCancelRequests = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmbKnownBBS
        '
        Me.cmbKnownBBS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKnownBBS.FormattingEnabled = True
        Me.cmbKnownBBS.Location = New System.Drawing.Point(77, 41)
        Me.cmbKnownBBS.Name = "cmbKnownBBS"
        Me.cmbKnownBBS.Size = New System.Drawing.Size(101, 21)
        Me.cmbKnownBBS.TabIndex = 0
        '
        'btnRemoveBBS
        '
        Me.btnRemoveBBS.Location = New System.Drawing.Point(187, 41)
        Me.btnRemoveBBS.Name = "btnRemoveBBS"
        Me.btnRemoveBBS.Size = New System.Drawing.Size(60, 21)
        Me.btnRemoveBBS.TabIndex = 1
        Me.btnRemoveBBS.Text = "Remove BBS"
        Me.btnRemoveBBS.UseVisualStyleBackColor = True
        '
        'btnRequestNewBBS
        '
        Me.btnRequestNewBBS.Location = New System.Drawing.Point(78, 75)
        Me.btnRequestNewBBS.Name = "btnRequestNewBBS"
        Me.btnRequestNewBBS.Size = New System.Drawing.Size(168, 23)
        Me.btnRequestNewBBS.TabIndex = 2
        Me.btnRequestNewBBS.Text = "Request Info. for New BBS"
        Me.btnRequestNewBBS.UseVisualStyleBackColor = True
        '
        'treeBBS
        '
        Me.treeBBS.Location = New System.Drawing.Point(48, 141)
        Me.treeBBS.Name = "treeBBS"
        Me.treeBBS.Size = New System.Drawing.Size(397, 269)
        Me.treeBBS.TabIndex = 3
        '
        'txtMessageDisplay
        '
        Me.txtMessageDisplay.AcceptsReturn = True
        Me.txtMessageDisplay.Location = New System.Drawing.Point(48, 441)
        Me.txtMessageDisplay.Multiline = True
        Me.txtMessageDisplay.Name = "txtMessageDisplay"
        Me.txtMessageDisplay.ReadOnly = True
        Me.txtMessageDisplay.Size = New System.Drawing.Size(397, 127)
        Me.txtMessageDisplay.TabIndex = 4
        '
        'btnAddTopic
        '
        Me.btnAddTopic.Location = New System.Drawing.Point(492, 153)
        Me.btnAddTopic.Name = "btnAddTopic"
        Me.btnAddTopic.Size = New System.Drawing.Size(135, 29)
        Me.btnAddTopic.TabIndex = 5
        Me.btnAddTopic.Text = "Add Topic"
        Me.btnAddTopic.UseVisualStyleBackColor = True
        '
        'btnRemoveTopic
        '
        Me.btnRemoveTopic.Location = New System.Drawing.Point(492, 194)
        Me.btnRemoveTopic.Name = "btnRemoveTopic"
        Me.btnRemoveTopic.Size = New System.Drawing.Size(135, 29)
        Me.btnRemoveTopic.TabIndex = 6
        Me.btnRemoveTopic.Text = "Remove Topic"
        Me.btnRemoveTopic.UseVisualStyleBackColor = True
        '
        'btnRenameTopic
        '
        Me.btnRenameTopic.Location = New System.Drawing.Point(492, 237)
        Me.btnRenameTopic.Name = "btnRenameTopic"
        Me.btnRenameTopic.Size = New System.Drawing.Size(135, 29)
        Me.btnRenameTopic.TabIndex = 7
        Me.btnRenameTopic.Text = "Rename Topic"
        Me.btnRenameTopic.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(492, 315)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(135, 29)
        Me.Button1.TabIndex = 8
        Me.Button1.Text = "Add Message"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btnRemoveMessage
        '
        Me.btnRemoveMessage.Location = New System.Drawing.Point(492, 359)
        Me.btnRemoveMessage.Name = "btnRemoveMessage"
        Me.btnRemoveMessage.Size = New System.Drawing.Size(135, 29)
        Me.btnRemoveMessage.TabIndex = 9
        Me.btnRemoveMessage.Text = "Remove Message"
        Me.btnRemoveMessage.UseVisualStyleBackColor = True
        '
        'btnReplaceMessage
        '
        Me.btnReplaceMessage.Location = New System.Drawing.Point(492, 405)
        Me.btnReplaceMessage.Name = "btnReplaceMessage"
        Me.btnReplaceMessage.Size = New System.Drawing.Size(135, 29)
        Me.btnReplaceMessage.TabIndex = 10
        Me.btnReplaceMessage.Text = "Replace Message"
        Me.btnReplaceMessage.UseVisualStyleBackColor = True
        '
        'btnPostRequests
        '
        Me.btnPostRequests.Location = New System.Drawing.Point(492, 478)
        Me.btnPostRequests.Name = "btnPostRequests"
        Me.btnPostRequests.Size = New System.Drawing.Size(135, 29)
        Me.btnPostRequests.TabIndex = 11
        Me.btnPostRequests.Text = "Post Requests"
        Me.btnPostRequests.UseVisualStyleBackColor = True
        '
        'btnCancelRequests
        '
        Me.btnCancelRequests.Location = New System.Drawing.Point(496, 525)
        Me.btnCancelRequests.Name = "btnCancelRequests"
        Me.btnCancelRequests.Size = New System.Drawing.Size(130, 25)
        Me.btnCancelRequests.TabIndex = 12
        Me.btnCancelRequests.Text = "Cancel Requests"
        Me.btnCancelRequests.UseVisualStyleBackColor = True
        '
        'DialogBBS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(668, 593)
        Me.Controls.Add(Me.btnCancelRequests)
        Me.Controls.Add(Me.btnPostRequests)
        Me.Controls.Add(Me.btnReplaceMessage)
        Me.Controls.Add(Me.btnRemoveMessage)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnRenameTopic)
        Me.Controls.Add(Me.btnRemoveTopic)
        Me.Controls.Add(Me.btnAddTopic)
        Me.Controls.Add(Me.txtMessageDisplay)
        Me.Controls.Add(Me.treeBBS)
        Me.Controls.Add(Me.btnRequestNewBBS)
        Me.Controls.Add(Me.btnRemoveBBS)
        Me.Controls.Add(Me.cmbKnownBBS)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogBBS"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Manage BBS Messages"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmbKnownBBS As Windows.Forms.ComboBox
    Friend WithEvents btnRemoveBBS As Windows.Forms.Button
    Friend WithEvents btnRequestNewBBS As Windows.Forms.Button
    Friend WithEvents treeBBS As Windows.Forms.TreeView
    Friend WithEvents txtMessageDisplay As Windows.Forms.TextBox
    Friend WithEvents btnAddTopic As Windows.Forms.Button
    Friend WithEvents btnRemoveTopic As Windows.Forms.Button
    Friend WithEvents btnRenameTopic As Windows.Forms.Button
    Friend WithEvents Button1 As Windows.Forms.Button
    Friend WithEvents btnRemoveMessage As Windows.Forms.Button
    Friend WithEvents btnReplaceMessage As Windows.Forms.Button
    Friend WithEvents btnPostRequests As Windows.Forms.Button
    Friend WithEvents btnCancelRequests As Windows.Forms.Button
End Class

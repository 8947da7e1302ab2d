<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FindMessages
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FindMessages))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSearchText = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rboFieldSubject = New System.Windows.Forms.RadioButton()
        Me.rboFieldMessageID = New System.Windows.Forms.RadioButton()
        Me.rboFieldSource = New System.Windows.Forms.RadioButton()
        Me.rboFieldSender = New System.Windows.Forms.RadioButton()
        Me.rboFieldRecipient = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rboFieldBody = New System.Windows.Forms.RadioButton()
        Me.btnFindMessages = New System.Windows.Forms.Button()
        Me.btnCancelFind = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Search text:"
        '
        'txtSearchText
        '
        Me.txtSearchText.Location = New System.Drawing.Point(73, 23)
        Me.txtSearchText.Name = "txtSearchText"
        Me.txtSearchText.Size = New System.Drawing.Size(318, 20)
        Me.txtSearchText.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtSearchText)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 21)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(412, 66)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select messages containing this text"
        '
        'rboFieldSubject
        '
        Me.rboFieldSubject.AutoSize = True
        Me.rboFieldSubject.Location = New System.Drawing.Point(23, 25)
        Me.rboFieldSubject.Name = "rboFieldSubject"
        Me.rboFieldSubject.Size = New System.Drawing.Size(61, 17)
        Me.rboFieldSubject.TabIndex = 3
        Me.rboFieldSubject.TabStop = True
        Me.rboFieldSubject.Text = "Subject"
        Me.rboFieldSubject.UseVisualStyleBackColor = True
        '
        'rboFieldMessageID
        '
        Me.rboFieldMessageID.AutoSize = True
        Me.rboFieldMessageID.Location = New System.Drawing.Point(23, 45)
        Me.rboFieldMessageID.Name = "rboFieldMessageID"
        Me.rboFieldMessageID.Size = New System.Drawing.Size(82, 17)
        Me.rboFieldMessageID.TabIndex = 4
        Me.rboFieldMessageID.TabStop = True
        Me.rboFieldMessageID.Text = "Message ID"
        Me.rboFieldMessageID.UseVisualStyleBackColor = True
        '
        'rboFieldSource
        '
        Me.rboFieldSource.AutoSize = True
        Me.rboFieldSource.Location = New System.Drawing.Point(23, 65)
        Me.rboFieldSource.Name = "rboFieldSource"
        Me.rboFieldSource.Size = New System.Drawing.Size(59, 17)
        Me.rboFieldSource.TabIndex = 5
        Me.rboFieldSource.TabStop = True
        Me.rboFieldSource.Text = "Source"
        Me.rboFieldSource.UseVisualStyleBackColor = True
        '
        'rboFieldSender
        '
        Me.rboFieldSender.AutoSize = True
        Me.rboFieldSender.Location = New System.Drawing.Point(23, 85)
        Me.rboFieldSender.Name = "rboFieldSender"
        Me.rboFieldSender.Size = New System.Drawing.Size(59, 17)
        Me.rboFieldSender.TabIndex = 6
        Me.rboFieldSender.TabStop = True
        Me.rboFieldSender.Text = "Sender"
        Me.rboFieldSender.UseVisualStyleBackColor = True
        '
        'rboFieldRecipient
        '
        Me.rboFieldRecipient.AutoSize = True
        Me.rboFieldRecipient.Location = New System.Drawing.Point(23, 105)
        Me.rboFieldRecipient.Name = "rboFieldRecipient"
        Me.rboFieldRecipient.Size = New System.Drawing.Size(70, 17)
        Me.rboFieldRecipient.TabIndex = 7
        Me.rboFieldRecipient.TabStop = True
        Me.rboFieldRecipient.Text = "Recipient"
        Me.rboFieldRecipient.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rboFieldBody)
        Me.GroupBox2.Controls.Add(Me.rboFieldRecipient)
        Me.GroupBox2.Controls.Add(Me.rboFieldSender)
        Me.GroupBox2.Controls.Add(Me.rboFieldSource)
        Me.GroupBox2.Controls.Add(Me.rboFieldMessageID)
        Me.GroupBox2.Controls.Add(Me.rboFieldSubject)
        Me.GroupBox2.Location = New System.Drawing.Point(19, 102)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(131, 167)
        Me.GroupBox2.TabIndex = 8
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Field to search"
        '
        'rboFieldBody
        '
        Me.rboFieldBody.AutoSize = True
        Me.rboFieldBody.Location = New System.Drawing.Point(23, 125)
        Me.rboFieldBody.Name = "rboFieldBody"
        Me.rboFieldBody.Size = New System.Drawing.Size(94, 17)
        Me.rboFieldBody.TabIndex = 8
        Me.rboFieldBody.TabStop = True
        Me.rboFieldBody.Text = "Message body"
        Me.rboFieldBody.UseVisualStyleBackColor = True
        '
        'btnFindMessages
        '
        Me.btnFindMessages.Location = New System.Drawing.Point(187, 132)
        Me.btnFindMessages.Name = "btnFindMessages"
        Me.btnFindMessages.Size = New System.Drawing.Size(165, 29)
        Me.btnFindMessages.TabIndex = 9
        Me.btnFindMessages.Text = "Select Matching Messages"
        Me.btnFindMessages.UseVisualStyleBackColor = True
        '
        'btnCancelFind
        '
        Me.btnCancelFind.Location = New System.Drawing.Point(187, 182)
        Me.btnCancelFind.Name = "btnCancelFind"
        Me.btnCancelFind.Size = New System.Drawing.Size(165, 29)
        Me.btnCancelFind.TabIndex = 10
        Me.btnCancelFind.Text = "Cancel Message Selection"
        Me.btnCancelFind.UseVisualStyleBackColor = True
        '
        'FindMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(457, 281)
        Me.Controls.Add(Me.btnCancelFind)
        Me.Controls.Add(Me.btnFindMessages)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FindMessages"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Find Messages"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSearchText As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rboFieldSubject As System.Windows.Forms.RadioButton
    Friend WithEvents rboFieldMessageID As System.Windows.Forms.RadioButton
    Friend WithEvents rboFieldSource As System.Windows.Forms.RadioButton
    Friend WithEvents rboFieldSender As System.Windows.Forms.RadioButton
    Friend WithEvents rboFieldRecipient As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFindMessages As System.Windows.Forms.Button
    Friend WithEvents btnCancelFind As System.Windows.Forms.Button
    Friend WithEvents rboFieldBody As System.Windows.Forms.RadioButton
End Class

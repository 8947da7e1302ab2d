<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReviewPendingMessages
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReviewPendingMessages))
        Me.btnDownloadCheckedMessages = New System.Windows.Forms.Button()
        Me.btnDisplayMessageList = New System.Windows.Forms.CheckBox()
        Me.btnSelectAllMessages = New System.Windows.Forms.Button()
        Me.btnDeselectAllMessages = New System.Windows.Forms.Button()
        Me.lstMessageCheckboxList = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rbnHoldMessages = New System.Windows.Forms.RadioButton()
        Me.rbnDeleteMessages = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtRemainingTime = New System.Windows.Forms.TextBox()
        Me.tmrTimeoutTimer = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnDownloadCheckedMessages
        '
        Me.btnDownloadCheckedMessages.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDownloadCheckedMessages.Location = New System.Drawing.Point(68, 400)
        Me.btnDownloadCheckedMessages.Name = "btnDownloadCheckedMessages"
        Me.btnDownloadCheckedMessages.Size = New System.Drawing.Size(203, 33)
        Me.btnDownloadCheckedMessages.TabIndex = 6
        Me.btnDownloadCheckedMessages.Text = "Download Checked Messages"
        Me.btnDownloadCheckedMessages.UseVisualStyleBackColor = True
        '
        'btnDisplayMessageList
        '
        Me.btnDisplayMessageList.AutoSize = True
        Me.btnDisplayMessageList.Location = New System.Drawing.Point(403, 248)
        Me.btnDisplayMessageList.Name = "btnDisplayMessageList"
        Me.btnDisplayMessageList.Size = New System.Drawing.Size(354, 19)
        Me.btnDisplayMessageList.TabIndex = 7
        Me.btnDisplayMessageList.Text = "Display this message review screen for each download cycle"
        Me.btnDisplayMessageList.UseVisualStyleBackColor = True
        '
        'btnSelectAllMessages
        '
        Me.btnSelectAllMessages.Location = New System.Drawing.Point(309, 400)
        Me.btnSelectAllMessages.Name = "btnSelectAllMessages"
        Me.btnSelectAllMessages.Size = New System.Drawing.Size(203, 33)
        Me.btnSelectAllMessages.TabIndex = 8
        Me.btnSelectAllMessages.Text = "Select All Messages"
        Me.btnSelectAllMessages.UseVisualStyleBackColor = True
        '
        'btnDeselectAllMessages
        '
        Me.btnDeselectAllMessages.Location = New System.Drawing.Point(550, 400)
        Me.btnDeselectAllMessages.Name = "btnDeselectAllMessages"
        Me.btnDeselectAllMessages.Size = New System.Drawing.Size(203, 33)
        Me.btnDeselectAllMessages.TabIndex = 9
        Me.btnDeselectAllMessages.Text = "Deselect All Messages"
        Me.btnDeselectAllMessages.UseVisualStyleBackColor = True
        '
        'lstMessageCheckboxList
        '
        Me.lstMessageCheckboxList.AllowColumnReorder = True
        Me.lstMessageCheckboxList.CheckBoxes = True
        Me.lstMessageCheckboxList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstMessageCheckboxList.HideSelection = False
        Me.lstMessageCheckboxList.Location = New System.Drawing.Point(20, 30)
        Me.lstMessageCheckboxList.Name = "lstMessageCheckboxList"
        Me.lstMessageCheckboxList.Size = New System.Drawing.Size(770, 201)
        Me.lstMessageCheckboxList.TabIndex = 2
        Me.lstMessageCheckboxList.UseCompatibleStateImageBehavior = False
        Me.lstMessageCheckboxList.View = System.Windows.Forms.View.Details
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(33, 240)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(245, 15)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Check the messages you want to download."
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox2.Controls.Add(Me.rbnHoldMessages)
        Me.GroupBox2.Controls.Add(Me.rbnDeleteMessages)
        Me.GroupBox2.Location = New System.Drawing.Point(20, 266)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(272, 78)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Select what to do with unchecked messages"
        '
        'rbnHoldMessages
        '
        Me.rbnHoldMessages.AutoSize = True
        Me.rbnHoldMessages.Location = New System.Drawing.Point(11, 24)
        Me.rbnHoldMessages.Name = "rbnHoldMessages"
        Me.rbnHoldMessages.Size = New System.Drawing.Size(227, 19)
        Me.rbnHoldMessages.TabIndex = 4
        Me.rbnHoldMessages.TabStop = True
        Me.rbnHoldMessages.Text = "Hold unchecked messages until later"
        Me.rbnHoldMessages.UseVisualStyleBackColor = True
        '
        'rbnDeleteMessages
        '
        Me.rbnDeleteMessages.AutoSize = True
        Me.rbnDeleteMessages.Location = New System.Drawing.Point(11, 48)
        Me.rbnDeleteMessages.Name = "rbnDeleteMessages"
        Me.rbnDeleteMessages.Size = New System.Drawing.Size(254, 19)
        Me.rbnDeleteMessages.TabIndex = 5
        Me.rbnDeleteMessages.TabStop = True
        Me.rbnDeleteMessages.Text = "Permanently delete unchecked messages"
        Me.rbnDeleteMessages.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtRemainingTime)
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Controls.Add(Me.btnDisplayMessageList)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lstMessageCheckboxList)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(12, 25)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(816, 434)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Pending incoming messages"
        '
        'txtRemainingTime
        '
        Me.txtRemainingTime.BackColor = System.Drawing.SystemColors.Control
        Me.txtRemainingTime.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtRemainingTime.Location = New System.Drawing.Point(355, 293)
        Me.txtRemainingTime.Name = "txtRemainingTime"
        Me.txtRemainingTime.Size = New System.Drawing.Size(338, 14)
        Me.txtRemainingTime.TabIndex = 7
        '
        'tmrTimeoutTimer
        '
        Me.tmrTimeoutTimer.Interval = 1000
        '
        'ReviewPendingMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(850, 471)
        Me.Controls.Add(Me.btnDeselectAllMessages)
        Me.Controls.Add(Me.btnSelectAllMessages)
        Me.Controls.Add(Me.btnDownloadCheckedMessages)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ReviewPendingMessages"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Review Pending Messages"
        Me.TopMost = True
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnDownloadCheckedMessages As Button
    Friend WithEvents btnDisplayMessageList As CheckBox
    Friend WithEvents btnSelectAllMessages As Button
    Friend WithEvents btnDeselectAllMessages As Button
    Friend WithEvents lstMessageCheckboxList As ListView
    Friend WithEvents Label1 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents rbnHoldMessages As RadioButton
    Friend WithEvents rbnDeleteMessages As RadioButton
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents tmrTimeoutTimer As Timer
    Friend WithEvents txtRemainingTime As TextBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogNeedViewfax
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogNeedViewfax))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtViewfaxFolder = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkInhibitViewfaxPrompt = New System.Windows.Forms.CheckBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnDownloadViewfax = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(253, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "The Viewfax program is needed to display GRIB files"
        '
        'txtViewfaxFolder
        '
        Me.txtViewfaxFolder.Location = New System.Drawing.Point(28, 20)
        Me.txtViewfaxFolder.Name = "txtViewfaxFolder"
        Me.txtViewfaxFolder.Size = New System.Drawing.Size(219, 20)
        Me.txtViewfaxFolder.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtViewfaxFolder)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 49)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(275, 55)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Folder where Viewfax is located"
        '
        'chkInhibitViewfaxPrompt
        '
        Me.chkInhibitViewfaxPrompt.AutoSize = True
        Me.chkInhibitViewfaxPrompt.Location = New System.Drawing.Point(52, 166)
        Me.chkInhibitViewfaxPrompt.Name = "chkInhibitViewfaxPrompt"
        Me.chkInhibitViewfaxPrompt.Size = New System.Drawing.Size(169, 17)
        Me.chkInhibitViewfaxPrompt.TabIndex = 3
        Me.chkInhibitViewfaxPrompt.Text = "Don't display this screen again"
        Me.chkInhibitViewfaxPrompt.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(56, 201)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(82, 23)
        Me.btnUpdate.TabIndex = 4
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(190, 201)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(82, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnDownloadViewfax
        '
        Me.btnDownloadViewfax.Location = New System.Drawing.Point(52, 120)
        Me.btnDownloadViewfax.Name = "btnDownloadViewfax"
        Me.btnDownloadViewfax.Size = New System.Drawing.Size(220, 28)
        Me.btnDownloadViewfax.TabIndex = 6
        Me.btnDownloadViewfax.Text = "Go to Viewfax Download Site"
        Me.btnDownloadViewfax.UseVisualStyleBackColor = True
        '
        'DialogNeedViewfax
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(316, 253)
        Me.Controls.Add(Me.btnDownloadViewfax)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.chkInhibitViewfaxPrompt)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogNeedViewfax"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Viewfax Program Needed"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents txtViewfaxFolder As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkInhibitViewfaxPrompt As CheckBox
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnDownloadViewfax As Button
End Class

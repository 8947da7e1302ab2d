<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogNeedPropUpdate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogNeedPropUpdate))
        Me.lblAdvice = New System.Windows.Forms.Label()
        Me.btnYes = New System.Windows.Forms.Button()
        Me.btnNo = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblAdvice
        '
        Me.lblAdvice.AutoSize = True
        Me.lblAdvice.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblAdvice.Location = New System.Drawing.Point(12, 23)
        Me.lblAdvice.Name = "lblAdvice"
        Me.lblAdvice.Size = New System.Drawing.Size(462, 15)
        Me.lblAdvice.TabIndex = 0
        Me.lblAdvice.Text = "Tortatra Express needs to update propagation estimates for channels.  Update now?"
        '
        'btnYes
        '
        Me.btnYes.Location = New System.Drawing.Point(111, 74)
        Me.btnYes.Name = "btnYes"
        Me.btnYes.Size = New System.Drawing.Size(110, 27)
        Me.btnYes.TabIndex = 1
        Me.btnYes.Text = "Yes - Update"
        Me.btnYes.UseVisualStyleBackColor = True
        '
        'btnNo
        '
        Me.btnNo.Location = New System.Drawing.Point(274, 74)
        Me.btnNo.Name = "btnNo"
        Me.btnNo.Size = New System.Drawing.Size(110, 27)
        Me.btnNo.TabIndex = 2
        Me.btnNo.Text = "No - Wait till later"
        Me.btnNo.UseVisualStyleBackColor = True
        '
        'DialogNeedPropUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(483, 123)
        Me.Controls.Add(Me.btnNo)
        Me.Controls.Add(Me.btnYes)
        Me.Controls.Add(Me.lblAdvice)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogNeedPropUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Need To Update Propagation Estimates"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblAdvice As Label
    Friend WithEvents btnYes As Button
    Friend WithEvents btnNo As Button
End Class

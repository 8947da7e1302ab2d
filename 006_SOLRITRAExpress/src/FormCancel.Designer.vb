<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCancel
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormCancel))
        Me.btnCancelForm = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnCancelForm
        '
        Me.btnCancelForm.Location = New System.Drawing.Point(28, 25)
        Me.btnCancelForm.Name = "btnCancelForm"
        Me.btnCancelForm.Size = New System.Drawing.Size(122, 30)
        Me.btnCancelForm.TabIndex = 0
        Me.btnCancelForm.Text = "Cancel Form Input"
        Me.btnCancelForm.UseVisualStyleBackColor = True
        '
        'FormCancel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(179, 81)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancelForm)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FormCancel"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Cancel"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCancelForm As System.Windows.Forms.Button
End Class

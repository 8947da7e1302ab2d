<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewMeshServicesJson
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
        Me.txtJson = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtJson
        '
        Me.txtJson.AcceptsReturn = True
        Me.txtJson.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtJson.Location = New System.Drawing.Point(0, 0)
        Me.txtJson.Multiline = True
        Me.txtJson.Name = "txtJson"
        Me.txtJson.ReadOnly = True
        Me.txtJson.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtJson.Size = New System.Drawing.Size(513, 441)
        Me.txtJson.TabIndex = 0
        Me.txtJson.WordWrap = False
        '
        'ViewMeshServicesJson
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(513, 441)
        Me.Controls.Add(Me.txtJson)
        Me.Name = "ViewMeshServicesJson"
        Me.Text = "MESH Services Json Description"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtJson As System.Windows.Forms.TextBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dialog309PageSize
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Dialog309PageSize))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtLinesPerPage = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPageWidth = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtColWidth = New System.Windows.Forms.TextBox()
        Me.btnSetDefaultValues = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(48, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Lines per page:"
        '
        'txtLinesPerPage
        '
        Me.txtLinesPerPage.Location = New System.Drawing.Point(129, 16)
        Me.txtLinesPerPage.Name = "txtLinesPerPage"
        Me.txtLinesPerPage.Size = New System.Drawing.Size(52, 20)
        Me.txtLinesPerPage.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(30, 44)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Page width (pixels):"
        '
        'txtPageWidth
        '
        Me.txtPageWidth.Location = New System.Drawing.Point(129, 42)
        Me.txtPageWidth.Name = "txtPageWidth"
        Me.txtPageWidth.Size = New System.Drawing.Size(52, 20)
        Me.txtPageWidth.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 69)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(108, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Column width (pixels):"
        '
        'txtColWidth
        '
        Me.txtColWidth.Location = New System.Drawing.Point(129, 68)
        Me.txtColWidth.Name = "txtColWidth"
        Me.txtColWidth.Size = New System.Drawing.Size(52, 20)
        Me.txtColWidth.TabIndex = 5
        '
        'btnSetDefaultValues
        '
        Me.btnSetDefaultValues.Location = New System.Drawing.Point(192, 41)
        Me.btnSetDefaultValues.Name = "btnSetDefaultValues"
        Me.btnSetDefaultValues.Size = New System.Drawing.Size(118, 25)
        Me.btnSetDefaultValues.TabIndex = 6
        Me.btnSetDefaultValues.Text = "Set Default Values"
        Me.btnSetDefaultValues.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(56, 116)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(88, 25)
        Me.btnSave.TabIndex = 7
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(182, 116)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 25)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Dialog309PageSize
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(326, 163)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnSetDefaultValues)
        Me.Controls.Add(Me.txtColWidth)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPageWidth)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtLinesPerPage)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Dialog309PageSize"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ICS-309 Page Layout Parameters"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents txtLinesPerPage As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtPageWidth As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtColWidth As TextBox
    Friend WithEvents btnSetDefaultValues As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
End Class

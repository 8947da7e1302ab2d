<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogFormsAutoupdate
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
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.BtnUpdate = New System.Windows.Forms.Button()
        Me.lblCV = New System.Windows.Forms.Label()
        Me.lblNV = New System.Windows.Forms.Label()
        Me.lblTR = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnAbort
        '
        Me.btnAbort.Location = New System.Drawing.Point(58, 183)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(113, 28)
        Me.btnAbort.TabIndex = 2
        Me.btnAbort.TabStop = False
        Me.btnAbort.Text = "Remind Me Later"
        Me.btnAbort.UseVisualStyleBackColor = True
        '
        'BtnUpdate
        '
        Me.BtnUpdate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnUpdate.Location = New System.Drawing.Point(229, 182)
        Me.BtnUpdate.Name = "BtnUpdate"
        Me.BtnUpdate.Size = New System.Drawing.Size(106, 29)
        Me.BtnUpdate.TabIndex = 1
        Me.BtnUpdate.Text = "Update Now" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.BtnUpdate.UseVisualStyleBackColor = True
        '
        'lblCV
        '
        Me.lblCV.AutoSize = True
        Me.lblCV.Location = New System.Drawing.Point(186, 106)
        Me.lblCV.Name = "lblCV"
        Me.lblCV.Size = New System.Drawing.Size(16, 13)
        Me.lblCV.TabIndex = 3
        Me.lblCV.Text = "---"
        '
        'lblNV
        '
        Me.lblNV.AutoSize = True
        Me.lblNV.Location = New System.Drawing.Point(186, 126)
        Me.lblNV.Name = "lblNV"
        Me.lblNV.Size = New System.Drawing.Size(16, 13)
        Me.lblNV.TabIndex = 4
        Me.lblNV.Text = "---"
        '
        'lblTR
        '
        Me.lblTR.AutoSize = True
        Me.lblTR.Location = New System.Drawing.Point(186, 145)
        Me.lblTR.Name = "lblTR"
        Me.lblTR.Size = New System.Drawing.Size(16, 13)
        Me.lblTR.TabIndex = 5
        Me.lblTR.Text = "---"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(95, 110)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Current Version: "
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(95, 128)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "New Version:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(95, 147)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(86, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Time Remaining:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(375, 64)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "A new version of Tortatra Standard Forms has been released.  " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Click 'Update Now" &
    "' to install the update.  " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Click 'Remind Me Later' if you do not wish to update" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "at this " &
    "time."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'DialogFormsAutoupdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(410, 233)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblTR)
        Me.Controls.Add(Me.lblNV)
        Me.Controls.Add(Me.lblCV)
        Me.Controls.Add(Me.BtnUpdate)
        Me.Controls.Add(Me.btnAbort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogFormsAutoupdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Standard Forms Autoupdate"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnAbort As Button
    Friend WithEvents BtnUpdate As Button
    Friend WithEvents lblCV As Label
    Friend WithEvents lblNV As Label
    Friend WithEvents lblTR As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label1 As Label
End Class

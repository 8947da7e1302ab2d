<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseAgreement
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseAgreement))
        Me.pnlBottem = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUseProgram = New System.Windows.Forms.Button()
        Me.btnPrintLicense = New System.Windows.Forms.Button()
        Me.chkAgreeToLicense = New System.Windows.Forms.CheckBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.txtLicense = New System.Windows.Forms.RichTextBox()
        Me.txtNewVersion = New System.Windows.Forms.RichTextBox()
        Me.pnlBottem.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBottem
        '
        Me.pnlBottem.Controls.Add(Me.txtNewVersion)
        Me.pnlBottem.Controls.Add(Me.btnCancel)
        Me.pnlBottem.Controls.Add(Me.btnUseProgram)
        Me.pnlBottem.Controls.Add(Me.btnPrintLicense)
        Me.pnlBottem.Controls.Add(Me.chkAgreeToLicense)
        Me.pnlBottem.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottem.Location = New System.Drawing.Point(0, 315)
        Me.pnlBottem.Name = "pnlBottem"
        Me.pnlBottem.Size = New System.Drawing.Size(698, 141)
        Me.pnlBottem.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(381, 83)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(206, 34)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel and Close the Program"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUseProgram
        '
        Me.btnUseProgram.Enabled = False
        Me.btnUseProgram.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUseProgram.Location = New System.Drawing.Point(109, 83)
        Me.btnUseProgram.Name = "btnUseProgram"
        Me.btnUseProgram.Size = New System.Drawing.Size(206, 34)
        Me.btnUseProgram.TabIndex = 3
        Me.btnUseProgram.Text = "Begin Using Program"
        Me.btnUseProgram.UseVisualStyleBackColor = True
        '
        'btnPrintLicense
        '
        Me.btnPrintLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrintLicense.Location = New System.Drawing.Point(475, 40)
        Me.btnPrintLicense.Name = "btnPrintLicense"
        Me.btnPrintLicense.Size = New System.Drawing.Size(180, 32)
        Me.btnPrintLicense.TabIndex = 2
        Me.btnPrintLicense.Text = "Print License Agreement"
        Me.btnPrintLicense.UseVisualStyleBackColor = True
        '
        'chkAgreeToLicense
        '
        Me.chkAgreeToLicense.AutoSize = True
        Me.chkAgreeToLicense.Enabled = False
        Me.chkAgreeToLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAgreeToLicense.Location = New System.Drawing.Point(44, 44)
        Me.chkAgreeToLicense.Name = "chkAgreeToLicense"
        Me.chkAgreeToLicense.Size = New System.Drawing.Size(379, 20)
        Me.chkAgreeToLicense.TabIndex = 1
        Me.chkAgreeToLicense.Text = "I agree to the terms and conditions of the license agreement"
        Me.chkAgreeToLicense.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'txtLicense
        '
        Me.txtLicense.BackColor = System.Drawing.SystemColors.Window
        Me.txtLicense.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLicense.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLicense.Location = New System.Drawing.Point(0, 0)
        Me.txtLicense.Margin = New System.Windows.Forms.Padding(100)
        Me.txtLicense.Name = "txtLicense"
        Me.txtLicense.ReadOnly = True
        Me.txtLicense.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLicense.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.txtLicense.Size = New System.Drawing.Size(698, 315)
        Me.txtLicense.TabIndex = 1
        Me.txtLicense.TabStop = False
        Me.txtLicense.Text = ""
        '
        'txtNewVersion
        '
        Me.txtNewVersion.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtNewVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewVersion.Location = New System.Drawing.Point(44, 15)
        Me.txtNewVersion.Multiline = False
        Me.txtNewVersion.Name = "txtNewVersion"
        Me.txtNewVersion.ReadOnly = True
        Me.txtNewVersion.Size = New System.Drawing.Size(611, 19)
        Me.txtNewVersion.TabIndex = 5
        Me.txtNewVersion.TabStop = False
        Me.txtNewVersion.Text = ""
        Me.txtNewVersion.Visible = False
        '
        'LicenseAgreement
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(698, 456)
        Me.Controls.Add(Me.txtLicense)
        Me.Controls.Add(Me.pnlBottem)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "LicenseAgreement"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tortatra Software License Agreement"
        Me.pnlBottem.ResumeLayout(False)
        Me.pnlBottem.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBottem As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUseProgram As System.Windows.Forms.Button
    Friend WithEvents btnPrintLicense As System.Windows.Forms.Button
    Friend WithEvents chkAgreeToLicense As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents txtLicense As System.Windows.Forms.RichTextBox
    Friend WithEvents txtNewVersion As System.Windows.Forms.RichTextBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserOptions))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtAlternateAddress = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.numMaxSize = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPrefix = New System.Windows.Forms.TextBox()
        Me.txtSuffix = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnPost = New System.Windows.Forms.Button()
        Me.bntCancel = New System.Windows.Forms.Button()
        Me.btnQuery = New System.Windows.Forms.Button()
        CType(Me.numMaxSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(431, 29)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "This dialog will create a message to request or change your user options. Once cr" & _
    "eated the message must be forwarded by radio or telnet to the Tortatra system."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(410, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Send ALL my inbound traffic to this alternate address. Leave blank to stop forwar" & _
    "ding."
        '
        'txtAlternateAddress
        '
        Me.txtAlternateAddress.Location = New System.Drawing.Point(12, 67)
        Me.txtAlternateAddress.Name = "txtAlternateAddress"
        Me.txtAlternateAddress.Size = New System.Drawing.Size(422, 20)
        Me.txtAlternateAddress.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 99)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(325, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Limit the size of messages (in compressed form) addressed to me to:"
        '
        'numMaxSize
        '
        Me.numMaxSize.Increment = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.numMaxSize.Location = New System.Drawing.Point(12, 115)
        Me.numMaxSize.Maximum = New Decimal(New Integer() {120000, 0, 0, 0})
        Me.numMaxSize.Minimum = New Decimal(New Integer() {4000, 0, 0, 0})
        Me.numMaxSize.Name = "numMaxSize"
        Me.numMaxSize.Size = New System.Drawing.Size(71, 20)
        Me.numMaxSize.TabIndex = 1
        Me.numMaxSize.Value = New Decimal(New Integer() {120000, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(88, 117)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(33, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Bytes"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 148)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(263, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Use the following out-of-country prefix with my callsign:"
        '
        'txtPrefix
        '
        Me.txtPrefix.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtPrefix.Location = New System.Drawing.Point(12, 164)
        Me.txtPrefix.Name = "txtPrefix"
        Me.txtPrefix.Size = New System.Drawing.Size(120, 20)
        Me.txtPrefix.TabIndex = 2
        '
        'txtSuffix
        '
        Me.txtSuffix.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtSuffix.Location = New System.Drawing.Point(12, 212)
        Me.txtSuffix.Name = "txtSuffix"
        Me.txtSuffix.Size = New System.Drawing.Size(120, 20)
        Me.txtSuffix.TabIndex = 3
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 196)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(262, 13)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Use the following out-of-country suffix with my callsign:"
        '
        'btnPost
        '
        Me.btnPost.Location = New System.Drawing.Point(180, 251)
        Me.btnPost.Name = "btnPost"
        Me.btnPost.Size = New System.Drawing.Size(106, 29)
        Me.btnPost.TabIndex = 5
        Me.btnPost.Text = "Post"
        Me.btnPost.UseVisualStyleBackColor = True
        '
        'bntCancel
        '
        Me.bntCancel.Location = New System.Drawing.Point(292, 251)
        Me.bntCancel.Name = "bntCancel"
        Me.bntCancel.Size = New System.Drawing.Size(106, 29)
        Me.bntCancel.TabIndex = 6
        Me.bntCancel.Text = "Cancel"
        Me.bntCancel.UseVisualStyleBackColor = True
        '
        'btnQuery
        '
        Me.btnQuery.Location = New System.Drawing.Point(68, 251)
        Me.btnQuery.Name = "btnQuery"
        Me.btnQuery.Size = New System.Drawing.Size(106, 29)
        Me.btnQuery.TabIndex = 4
        Me.btnQuery.Text = "Query Only"
        Me.btnQuery.UseVisualStyleBackColor = True
        '
        'UserOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(466, 292)
        Me.Controls.Add(Me.btnQuery)
        Me.Controls.Add(Me.bntCancel)
        Me.Controls.Add(Me.btnPost)
        Me.Controls.Add(Me.txtSuffix)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtPrefix)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.numMaxSize)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtAlternateAddress)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " User Options"
        CType(Me.numMaxSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtAlternateAddress As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents numMaxSize As NumericUpDown
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtPrefix As TextBox
    Friend WithEvents txtSuffix As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents btnPost As Button
    Friend WithEvents bntCancel As Button
    Friend WithEvents btnQuery As Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VaraFMSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VaraFMSetup))
        Me.txtVaraProgram = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.txtDataPort = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.nudCommandPort = New System.Windows.Forms.NumericUpDown()
        Me.chkAutoLaunchVaraFM = New System.Windows.Forms.CheckBox()
        Me.lblAutoConnect = New System.Windows.Forms.Label()
        Me.cmbAutoConnect = New System.Windows.Forms.ComboBox()
        Me.chkCallIfPending = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkShowVaraTNC = New System.Windows.Forms.CheckBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnAddFavorite = New System.Windows.Forms.Button()
        Me.btnEditFavorite = New System.Windows.Forms.Button()
        Me.btnRemoveFavorite = New System.Windows.Forms.Button()
        Me.txtTNCAddress = New System.Windows.Forms.ComboBox()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtVaraProgram
        '
        Me.txtVaraProgram.Location = New System.Drawing.Point(179, 119)
        Me.txtVaraProgram.Name = "txtVaraProgram"
        Me.txtVaraProgram.Size = New System.Drawing.Size(227, 20)
        Me.txtVaraProgram.TabIndex = 319
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(42, 121)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(135, 13)
        Me.Label2.TabIndex = 318
        Me.Label2.Text = "VARA FM Modem location:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 317
        Me.Label1.Text = "Virtual TNC host address/name:"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(227, 295)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 316
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(111, 295)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 315
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'txtDataPort
        '
        Me.txtDataPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtDataPort.Enabled = False
        Me.txtDataPort.Location = New System.Drawing.Point(333, 82)
        Me.txtDataPort.MaxLength = 2
        Me.txtDataPort.Name = "txtDataPort"
        Me.txtDataPort.ReadOnly = True
        Me.txtDataPort.Size = New System.Drawing.Size(73, 20)
        Me.txtDataPort.TabIndex = 312
        Me.txtDataPort.TabStop = False
        Me.txtDataPort.Text = "8501"
        Me.txtDataPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(275, 85)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 314
        Me.Label16.Text = "Data Port:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(41, 84)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(136, 13)
        Me.Label15.TabIndex = 313
        Me.Label15.Text = "Virtual TNC Command Port:"
        '
        'nudCommandPort
        '
        Me.nudCommandPort.Location = New System.Drawing.Point(179, 82)
        Me.nudCommandPort.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.nudCommandPort.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudCommandPort.Name = "nudCommandPort"
        Me.nudCommandPort.Size = New System.Drawing.Size(73, 20)
        Me.nudCommandPort.TabIndex = 311
        Me.nudCommandPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudCommandPort.Value = New Decimal(New Integer() {8300, 0, 0, 0})
        '
        'chkAutoLaunchVaraFM
        '
        Me.chkAutoLaunchVaraFM.AutoSize = True
        Me.chkAutoLaunchVaraFM.Location = New System.Drawing.Point(80, 151)
        Me.chkAutoLaunchVaraFM.Name = "chkAutoLaunchVaraFM"
        Me.chkAutoLaunchVaraFM.Size = New System.Drawing.Size(307, 17)
        Me.chkAutoLaunchVaraFM.TabIndex = 322
        Me.chkAutoLaunchVaraFM.Text = "Automatically launch Vara FM TNC when session is opened"
        Me.chkAutoLaunchVaraFM.UseVisualStyleBackColor = True
        '
        'lblAutoConnect
        '
        Me.lblAutoConnect.AutoSize = True
        Me.lblAutoConnect.Location = New System.Drawing.Point(13, 25)
        Me.lblAutoConnect.Name = "lblAutoConnect"
        Me.lblAutoConnect.Size = New System.Drawing.Size(93, 13)
        Me.lblAutoConnect.TabIndex = 324
        Me.lblAutoConnect.Text = "Autoconnect time:"
        '
        'cmbAutoConnect
        '
        Me.cmbAutoConnect.FormattingEnabled = True
        Me.cmbAutoConnect.Items.AddRange(New Object() {"Disabled", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "3 Hours", "4 Hours", "6 Hours", "12 Hours", "24 Hours"})
        Me.cmbAutoConnect.Location = New System.Drawing.Point(107, 22)
        Me.cmbAutoConnect.Name = "cmbAutoConnect"
        Me.cmbAutoConnect.Size = New System.Drawing.Size(106, 21)
        Me.cmbAutoConnect.TabIndex = 323
        '
        'chkCallIfPending
        '
        Me.chkCallIfPending.AutoSize = True
        Me.chkCallIfPending.Location = New System.Drawing.Point(13, 49)
        Me.chkCallIfPending.Name = "chkCallIfPending"
        Me.chkCallIfPending.Size = New System.Drawing.Size(316, 17)
        Me.chkCallIfPending.TabIndex = 325
        Me.chkCallIfPending.Text = "Automatically call when there are pending outgoing messages"
        Me.chkCallIfPending.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkCallIfPending)
        Me.GroupBox1.Controls.Add(Me.lblAutoConnect)
        Me.GroupBox1.Controls.Add(Me.cmbAutoConnect)
        Me.GroupBox1.Location = New System.Drawing.Point(67, 201)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(339, 80)
        Me.GroupBox1.TabIndex = 326
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatic Calling"
        '
        'chkShowVaraTNC
        '
        Me.chkShowVaraTNC.AutoSize = True
        Me.chkShowVaraTNC.Location = New System.Drawing.Point(80, 172)
        Me.chkShowVaraTNC.Name = "chkShowVaraTNC"
        Me.chkShowVaraTNC.Size = New System.Drawing.Size(247, 17)
        Me.chkShowVaraTNC.TabIndex = 327
        Me.chkShowVaraTNC.Text = "Show Vara FM TNC screen when it's launched"
        Me.chkShowVaraTNC.UseVisualStyleBackColor = True
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(412, 119)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 20)
        Me.btnBrowse.TabIndex = 328
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnAddFavorite
        '
        Me.btnAddFavorite.Location = New System.Drawing.Point(179, 49)
        Me.btnAddFavorite.Name = "btnAddFavorite"
        Me.btnAddFavorite.Size = New System.Drawing.Size(95, 23)
        Me.btnAddFavorite.TabIndex = 329
        Me.btnAddFavorite.Text = "Add favorite"
        Me.btnAddFavorite.UseVisualStyleBackColor = True
        '
        'btnEditFavorite
        '
        Me.btnEditFavorite.Location = New System.Drawing.Point(282, 49)
        Me.btnEditFavorite.Name = "btnEditFavorite"
        Me.btnEditFavorite.Size = New System.Drawing.Size(95, 23)
        Me.btnEditFavorite.TabIndex = 330
        Me.btnEditFavorite.Text = "Edit favorite"
        Me.btnEditFavorite.UseVisualStyleBackColor = True
        '
        'btnRemoveFavorite
        '
        Me.btnRemoveFavorite.Location = New System.Drawing.Point(385, 49)
        Me.btnRemoveFavorite.Name = "btnRemoveFavorite"
        Me.btnRemoveFavorite.Size = New System.Drawing.Size(95, 23)
        Me.btnRemoveFavorite.TabIndex = 331
        Me.btnRemoveFavorite.Text = "Remove favorite"
        Me.btnRemoveFavorite.UseVisualStyleBackColor = True
        '
        'txtTNCAddress
        '
        Me.txtTNCAddress.FormattingEnabled = True
        Me.txtTNCAddress.Location = New System.Drawing.Point(179, 21)
        Me.txtTNCAddress.Name = "txtTNCAddress"
        Me.txtTNCAddress.Size = New System.Drawing.Size(301, 21)
        Me.txtTNCAddress.TabIndex = 332
        '
        'VaraFMSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(497, 356)
        Me.Controls.Add(Me.txtTNCAddress)
        Me.Controls.Add(Me.btnRemoveFavorite)
        Me.Controls.Add(Me.btnEditFavorite)
        Me.Controls.Add(Me.btnAddFavorite)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.chkShowVaraTNC)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkAutoLaunchVaraFM)
        Me.Controls.Add(Me.txtVaraProgram)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtDataPort)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.nudCommandPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "VaraFMSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Vara FM Setup"
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtVaraProgram As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnUpdate As Button
    Friend WithEvents txtDataPort As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents nudCommandPort As NumericUpDown
    Friend WithEvents chkAutoLaunchVaraFM As CheckBox
    Friend WithEvents lblAutoConnect As Label
    Friend WithEvents cmbAutoConnect As ComboBox
    Friend WithEvents chkCallIfPending As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkShowVaraTNC As CheckBox
    Friend WithEvents btnBrowse As Button
    Friend WithEvents btnAddFavorite As Button
    Friend WithEvents btnEditFavorite As Button
    Friend WithEvents btnRemoveFavorite As Button
    Friend WithEvents txtTNCAddress As ComboBox
End Class

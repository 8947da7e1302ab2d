<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GetPacketSSID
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GetPacketSSID))
        Me.txtExplanation = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbPostOffice = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbRadioOnly = New System.Windows.Forms.ComboBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblChangeNote = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtExplanation
        '
        Me.txtExplanation.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtExplanation.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtExplanation.Location = New System.Drawing.Point(17, 11)
        Me.txtExplanation.Margin = New System.Windows.Forms.Padding(8)
        Me.txtExplanation.Multiline = True
        Me.txtExplanation.Name = "txtExplanation"
        Me.txtExplanation.ReadOnly = True
        Me.txtExplanation.Size = New System.Drawing.Size(412, 63)
        Me.txtExplanation.TabIndex = 0
        Me.txtExplanation.TabStop = False
        Me.txtExplanation.Text = resources.GetString("txtExplanation.Text")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(50, 112)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(166, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "SSID for Post Office connections:"
        '
        'cmbPostOffice
        '
        Me.cmbPostOffice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPostOffice.FormattingEnabled = True
        Me.cmbPostOffice.Items.AddRange(New Object() {"(none)", "-1", "-2", "-3", "-4", "-5", "-6", "-7", "-8", "-9", "-10", "-11", "-12", "-13", "-14", "-15"})
        Me.cmbPostOffice.Location = New System.Drawing.Point(218, 109)
        Me.cmbPostOffice.Name = "cmbPostOffice"
        Me.cmbPostOffice.Size = New System.Drawing.Size(56, 21)
        Me.cmbPostOffice.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(50, 142)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(164, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "SSID for Radio-only connections:"
        '
        'cmbRadioOnly
        '
        Me.cmbRadioOnly.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRadioOnly.FormattingEnabled = True
        Me.cmbRadioOnly.Items.AddRange(New Object() {"(none)", "-1", "-2", "-3", "-4", "-5", "-6", "-7", "-8", "-9", "-10", "-11", "-12", "-13", "-14", "-15"})
        Me.cmbRadioOnly.Location = New System.Drawing.Point(218, 139)
        Me.cmbRadioOnly.Name = "cmbRadioOnly"
        Me.cmbRadioOnly.Size = New System.Drawing.Size(56, 21)
        Me.cmbRadioOnly.TabIndex = 4
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(125, 182)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(80, 28)
        Me.btnUpdate.TabIndex = 5
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(255, 182)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 28)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblChangeNote
        '
        Me.lblChangeNote.AutoSize = True
        Me.lblChangeNote.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChangeNote.Location = New System.Drawing.Point(12, 77)
        Me.lblChangeNote.Name = "lblChangeNote"
        Me.lblChangeNote.Size = New System.Drawing.Size(433, 16)
        Me.lblChangeNote.TabIndex = 7
        Me.lblChangeNote.Text = "These SSIDs can be changed by clicking 'Settings' in a Packet session."
        '
        'GetPacketSSID
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(455, 224)
        Me.Controls.Add(Me.lblChangeNote)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.cmbRadioOnly)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbPostOffice)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtExplanation)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "GetPacketSSID"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Packet Special SSID"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtExplanation As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmbPostOffice As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbRadioOnly As ComboBox
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblChangeNote As Label
End Class

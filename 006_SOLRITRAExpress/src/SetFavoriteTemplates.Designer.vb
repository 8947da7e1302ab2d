<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetFavoriteTemplates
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetFavoriteTemplates))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtFavoriteTemplateName1 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtFavoriteTemplateFile1 = New System.Windows.Forms.TextBox()
        Me.btnBrowse1 = New System.Windows.Forms.Button()
        Me.btnBrowse2 = New System.Windows.Forms.Button()
        Me.txtFavoriteTemplateFile2 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtFavoriteTemplateName2 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnBrowse3 = New System.Windows.Forms.Button()
        Me.txtFavoriteTemplateFile3 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtFavoriteTemplateName3 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnBrowse4 = New System.Windows.Forms.Button()
        Me.txtFavoriteTemplateFile4 = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtFavoriteTemplateName4 = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(224, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Up to four favorite templates can be specified."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(338, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "These templates will be shown on the message composition menu bar."
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 26)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(73, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Display name:"
        '
        'txtFavoriteTemplateName1
        '
        Me.txtFavoriteTemplateName1.Location = New System.Drawing.Point(84, 25)
        Me.txtFavoriteTemplateName1.Name = "txtFavoriteTemplateName1"
        Me.txtFavoriteTemplateName1.Size = New System.Drawing.Size(243, 20)
        Me.txtFavoriteTemplateName1.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(29, 62)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(55, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "File name:"
        '
        'txtFavoriteTemplateFile1
        '
        Me.txtFavoriteTemplateFile1.Location = New System.Drawing.Point(84, 60)
        Me.txtFavoriteTemplateFile1.Name = "txtFavoriteTemplateFile1"
        Me.txtFavoriteTemplateFile1.Size = New System.Drawing.Size(459, 20)
        Me.txtFavoriteTemplateFile1.TabIndex = 5
        '
        'btnBrowse1
        '
        Me.btnBrowse1.Location = New System.Drawing.Point(554, 60)
        Me.btnBrowse1.Name = "btnBrowse1"
        Me.btnBrowse1.Size = New System.Drawing.Size(67, 20)
        Me.btnBrowse1.TabIndex = 6
        Me.btnBrowse1.Text = "Browse"
        Me.btnBrowse1.UseVisualStyleBackColor = True
        '
        'btnBrowse2
        '
        Me.btnBrowse2.Location = New System.Drawing.Point(554, 61)
        Me.btnBrowse2.Name = "btnBrowse2"
        Me.btnBrowse2.Size = New System.Drawing.Size(67, 20)
        Me.btnBrowse2.TabIndex = 11
        Me.btnBrowse2.Text = "Browse"
        Me.btnBrowse2.UseVisualStyleBackColor = True
        '
        'txtFavoriteTemplateFile2
        '
        Me.txtFavoriteTemplateFile2.Location = New System.Drawing.Point(84, 61)
        Me.txtFavoriteTemplateFile2.Name = "txtFavoriteTemplateFile2"
        Me.txtFavoriteTemplateFile2.Size = New System.Drawing.Size(459, 20)
        Me.txtFavoriteTemplateFile2.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(29, 63)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(55, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "File name:"
        '
        'txtFavoriteTemplateName2
        '
        Me.txtFavoriteTemplateName2.Location = New System.Drawing.Point(84, 26)
        Me.txtFavoriteTemplateName2.Name = "txtFavoriteTemplateName2"
        Me.txtFavoriteTemplateName2.Size = New System.Drawing.Size(243, 20)
        Me.txtFavoriteTemplateName2.TabIndex = 8
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(11, 27)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(73, 13)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Display name:"
        '
        'btnBrowse3
        '
        Me.btnBrowse3.Location = New System.Drawing.Point(554, 57)
        Me.btnBrowse3.Name = "btnBrowse3"
        Me.btnBrowse3.Size = New System.Drawing.Size(67, 20)
        Me.btnBrowse3.TabIndex = 16
        Me.btnBrowse3.Text = "Browse"
        Me.btnBrowse3.UseVisualStyleBackColor = True
        '
        'txtFavoriteTemplateFile3
        '
        Me.txtFavoriteTemplateFile3.Location = New System.Drawing.Point(84, 57)
        Me.txtFavoriteTemplateFile3.Name = "txtFavoriteTemplateFile3"
        Me.txtFavoriteTemplateFile3.Size = New System.Drawing.Size(459, 20)
        Me.txtFavoriteTemplateFile3.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(29, 59)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(55, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "File name:"
        '
        'txtFavoriteTemplateName3
        '
        Me.txtFavoriteTemplateName3.Location = New System.Drawing.Point(84, 22)
        Me.txtFavoriteTemplateName3.Name = "txtFavoriteTemplateName3"
        Me.txtFavoriteTemplateName3.Size = New System.Drawing.Size(243, 20)
        Me.txtFavoriteTemplateName3.TabIndex = 13
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(11, 23)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(73, 13)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Display name:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnBrowse1)
        Me.GroupBox1.Controls.Add(Me.txtFavoriteTemplateFile1)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtFavoriteTemplateName1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 57)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(635, 100)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Favorite Template 1"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnBrowse2)
        Me.GroupBox2.Controls.Add(Me.txtFavoriteTemplateFile2)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtFavoriteTemplateName2)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 163)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(635, 100)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Favorite Template 2"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnBrowse3)
        Me.GroupBox3.Controls.Add(Me.txtFavoriteTemplateFile3)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.txtFavoriteTemplateName3)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Location = New System.Drawing.Point(14, 280)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(635, 100)
        Me.GroupBox3.TabIndex = 19
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Favorite Template 3"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(212, 511)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(83, 27)
        Me.btnSave.TabIndex = 20
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(366, 510)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(83, 27)
        Me.btnCancel.TabIndex = 21
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnBrowse4
        '
        Me.btnBrowse4.Location = New System.Drawing.Point(554, 57)
        Me.btnBrowse4.Name = "btnBrowse4"
        Me.btnBrowse4.Size = New System.Drawing.Size(67, 20)
        Me.btnBrowse4.TabIndex = 16
        Me.btnBrowse4.Text = "Browse"
        Me.btnBrowse4.UseVisualStyleBackColor = True
        '
        'txtFavoriteTemplateFile4
        '
        Me.txtFavoriteTemplateFile4.Location = New System.Drawing.Point(84, 57)
        Me.txtFavoriteTemplateFile4.Name = "txtFavoriteTemplateFile4"
        Me.txtFavoriteTemplateFile4.Size = New System.Drawing.Size(459, 20)
        Me.txtFavoriteTemplateFile4.TabIndex = 15
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(29, 59)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(55, 13)
        Me.Label9.TabIndex = 14
        Me.Label9.Text = "File name:"
        '
        'txtFavoriteTemplateName4
        '
        Me.txtFavoriteTemplateName4.Location = New System.Drawing.Point(84, 22)
        Me.txtFavoriteTemplateName4.Name = "txtFavoriteTemplateName4"
        Me.txtFavoriteTemplateName4.Size = New System.Drawing.Size(243, 20)
        Me.txtFavoriteTemplateName4.TabIndex = 13
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(11, 23)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(73, 13)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "Display name:"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.btnBrowse4)
        Me.GroupBox4.Controls.Add(Me.txtFavoriteTemplateFile4)
        Me.GroupBox4.Controls.Add(Me.Label9)
        Me.GroupBox4.Controls.Add(Me.txtFavoriteTemplateName4)
        Me.GroupBox4.Controls.Add(Me.Label10)
        Me.GroupBox4.Location = New System.Drawing.Point(14, 400)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(635, 100)
        Me.GroupBox4.TabIndex = 22
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Favorite Template 4"
        '
        'SetFavoriteTemplates
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(661, 552)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "SetFavoriteTemplates"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Set Favorite Templates"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtFavoriteTemplateName1 As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtFavoriteTemplateFile1 As TextBox
    Friend WithEvents btnBrowse1 As Button
    Friend WithEvents btnBrowse2 As Button
    Friend WithEvents txtFavoriteTemplateFile2 As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtFavoriteTemplateName2 As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents btnBrowse3 As Button
    Friend WithEvents txtFavoriteTemplateFile3 As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtFavoriteTemplateName3 As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnBrowse4 As Button
    Friend WithEvents txtFavoriteTemplateFile4 As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents txtFavoriteTemplateName4 As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents GroupBox4 As GroupBox
End Class

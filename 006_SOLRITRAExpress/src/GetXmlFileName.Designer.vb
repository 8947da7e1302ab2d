<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GetXmlFileName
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GetXmlFileName))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnXmlBrowse = New System.Windows.Forms.Button()
        Me.btnFormDataBrowse = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmbFormDataFile = New System.Windows.Forms.ComboBox()
        Me.cmbXmlFile = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.txtBody = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtFrom = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(29, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(452, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Create a message with imported xml and optional FormData.txt files"
        '
        'btnImport
        '
        Me.btnImport.Location = New System.Drawing.Point(186, 432)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(129, 28)
        Me.btnImport.TabIndex = 7
        Me.btnImport.TabStop = False
        Me.btnImport.Text = "Create Message"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(379, 432)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(129, 28)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(50, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "XML file:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 65)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "FormData.txt file:"
        '
        'btnXmlBrowse
        '
        Me.btnXmlBrowse.Location = New System.Drawing.Point(483, 24)
        Me.btnXmlBrowse.Name = "btnXmlBrowse"
        Me.btnXmlBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnXmlBrowse.TabIndex = 5
        Me.btnXmlBrowse.TabStop = False
        Me.btnXmlBrowse.Text = "Browse"
        Me.btnXmlBrowse.UseVisualStyleBackColor = True
        '
        'btnFormDataBrowse
        '
        Me.btnFormDataBrowse.Location = New System.Drawing.Point(483, 62)
        Me.btnFormDataBrowse.Name = "btnFormDataBrowse"
        Me.btnFormDataBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnFormDataBrowse.TabIndex = 6
        Me.btnFormDataBrowse.TabStop = False
        Me.btnFormDataBrowse.Text = "Browse"
        Me.btnFormDataBrowse.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbFormDataFile)
        Me.GroupBox1.Controls.Add(Me.cmbXmlFile)
        Me.GroupBox1.Controls.Add(Me.btnFormDataBrowse)
        Me.GroupBox1.Controls.Add(Me.btnXmlBrowse)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(17, 45)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(585, 106)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Tortatra Form Files to Import"
        '
        'cmbFormDataFile
        '
        Me.cmbFormDataFile.FormattingEnabled = True
        Me.cmbFormDataFile.Location = New System.Drawing.Point(98, 63)
        Me.cmbFormDataFile.Name = "cmbFormDataFile"
        Me.cmbFormDataFile.Size = New System.Drawing.Size(366, 21)
        Me.cmbFormDataFile.TabIndex = 2
        '
        'cmbXmlFile
        '
        Me.cmbXmlFile.FormattingEnabled = True
        Me.cmbXmlFile.Location = New System.Drawing.Point(98, 25)
        Me.cmbXmlFile.Name = "cmbXmlFile"
        Me.cmbXmlFile.Size = New System.Drawing.Size(366, 21)
        Me.cmbXmlFile.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(48, 60)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(46, 13)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Subject:"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(98, 57)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(460, 20)
        Me.txtSubject.TabIndex = 4
        '
        'txtBody
        '
        Me.txtBody.Location = New System.Drawing.Point(98, 92)
        Me.txtBody.Multiline = True
        Me.txtBody.Name = "txtBody"
        Me.txtBody.Size = New System.Drawing.Size(460, 133)
        Me.txtBody.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(60, 95)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Body:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtFrom)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtBody)
        Me.GroupBox2.Controls.Add(Me.txtSubject)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Location = New System.Drawing.Point(17, 168)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(585, 243)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Optional Message Sender, Subject, and Body  (all fields are optional)"
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(98, 27)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(460, 20)
        Me.txtFrom.TabIndex = 3
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(61, 30)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(33, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "From:"
        '
        'GetXmlFileName
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(614, 476)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "GetXmlFileName"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create Message with Imported Form Files"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents btnImport As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents btnXmlBrowse As Button
    Friend WithEvents btnFormDataBrowse As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cmbFormDataFile As ComboBox
    Friend WithEvents cmbXmlFile As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtSubject As TextBox
    Friend WithEvents txtBody As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents txtFrom As TextBox
    Friend WithEvents Label6 As Label
End Class

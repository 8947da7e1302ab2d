<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogFormSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogFormSettings))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFormPort = New System.Windows.Forms.TextBox()
        Me.chkFormAutoOpen = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtFormServer = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.chkSendFormsAsPdf = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkFormAutoOpenReply = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkAttachFormXML = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkAttachFormXMLSMTP = New System.Windows.Forms.CheckBox()
        Me.chkCheckReportsProximity = New System.Windows.Forms.CheckBox()
        Me.chkShowExpressAfterForm = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(53, 47)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "IP port of form server:"
        '
        'txtFormPort
        '
        Me.txtFormPort.Location = New System.Drawing.Point(161, 45)
        Me.txtFormPort.Name = "txtFormPort"
        Me.txtFormPort.Size = New System.Drawing.Size(51, 20)
        Me.txtFormPort.TabIndex = 1
        '
        'chkFormAutoOpen
        '
        Me.chkFormAutoOpen.AutoSize = True
        Me.chkFormAutoOpen.Location = New System.Drawing.Point(24, 20)
        Me.chkFormAutoOpen.Name = "chkFormAutoOpen"
        Me.chkFormAutoOpen.Size = New System.Drawing.Size(283, 17)
        Me.chkFormAutoOpen.TabIndex = 2
        Me.chkFormAutoOpen.Text = "Automatically open forms when messages are selected"
        Me.chkFormAutoOpen.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(96, 475)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(88, 26)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(237, 475)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 26)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(34, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(127, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "IP address of form server:"
        '
        'txtFormServer
        '
        Me.txtFormServer.Location = New System.Drawing.Point(161, 19)
        Me.txtFormServer.Name = "txtFormServer"
        Me.txtFormServer.Size = New System.Drawing.Size(156, 20)
        Me.txtFormServer.TabIndex = 6
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Location = New System.Drawing.Point(19, 20)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(353, 97)
        Me.TextBox1.TabIndex = 7
        Me.TextBox1.Text = resources.GetString("TextBox1.Text")
        '
        'chkSendFormsAsPdf
        '
        Me.chkSendFormsAsPdf.AutoSize = True
        Me.chkSendFormsAsPdf.Location = New System.Drawing.Point(19, 126)
        Me.chkSendFormsAsPdf.Name = "chkSendFormsAsPdf"
        Me.chkSendFormsAsPdf.Size = New System.Drawing.Size(234, 17)
        Me.chkSendFormsAsPdf.TabIndex = 8
        Me.chkSendFormsAsPdf.Text = "Send forms as pdf files to Internet addresses"
        Me.chkSendFormsAsPdf.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkSendFormsAsPdf)
        Me.GroupBox1.Controls.Add(Me.TextBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(17, 295)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(385, 153)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Send Forms as pdf Files"
        '
        'chkFormAutoOpenReply
        '
        Me.chkFormAutoOpenReply.AutoSize = True
        Me.chkFormAutoOpenReply.Location = New System.Drawing.Point(24, 43)
        Me.chkFormAutoOpenReply.Name = "chkFormAutoOpenReply"
        Me.chkFormAutoOpenReply.Size = New System.Drawing.Size(348, 17)
        Me.chkFormAutoOpenReply.TabIndex = 10
        Me.chkFormAutoOpenReply.Text = "Automatically open reply forms when replying to messages with forms"
        Me.chkFormAutoOpenReply.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkFormAutoOpenReply)
        Me.GroupBox2.Controls.Add(Me.chkFormAutoOpen)
        Me.GroupBox2.Location = New System.Drawing.Point(17, 158)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(385, 72)
        Me.GroupBox2.TabIndex = 11
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Automatic Form Opening"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtFormServer)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.txtFormPort)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Location = New System.Drawing.Point(17, 7)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(385, 76)
        Me.GroupBox3.TabIndex = 12
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Form Server"
        '
        'chkAttachFormXML
        '
        Me.chkAttachFormXML.AutoSize = True
        Me.chkAttachFormXML.Location = New System.Drawing.Point(41, 110)
        Me.chkAttachFormXML.Name = "chkAttachFormXML"
        Me.chkAttachFormXML.Size = New System.Drawing.Size(327, 17)
        Me.chkAttachFormXML.TabIndex = 13
        Me.chkAttachFormXML.Text = "Attach XML files with form data to messages generated by forms"
        Me.chkAttachFormXML.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkAttachFormXMLSMTP)
        Me.GroupBox4.Location = New System.Drawing.Point(17, 91)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(385, 60)
        Me.GroupBox4.TabIndex = 14
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Sending Messages with Form Data"
        '
        'chkAttachFormXMLSMTP
        '
        Me.chkAttachFormXMLSMTP.AutoSize = True
        Me.chkAttachFormXMLSMTP.Location = New System.Drawing.Point(24, 38)
        Me.chkAttachFormXMLSMTP.Name = "chkAttachFormXMLSMTP"
        Me.chkAttachFormXMLSMTP.Size = New System.Drawing.Size(349, 17)
        Me.chkAttachFormXMLSMTP.TabIndex = 0
        Me.chkAttachFormXMLSMTP.Text = "Attach XML form files to messages going to Internet e-mail addresses"
        Me.chkAttachFormXMLSMTP.UseVisualStyleBackColor = True
        '
        'chkCheckReportsProximity
        '
        Me.chkCheckReportsProximity.AutoSize = True
        Me.chkCheckReportsProximity.Location = New System.Drawing.Point(41, 264)
        Me.chkCheckReportsProximity.Name = "chkCheckReportsProximity"
        Me.chkCheckReportsProximity.Size = New System.Drawing.Size(372, 17)
        Me.chkCheckReportsProximity.TabIndex = 15
        Me.chkCheckReportsProximity.Text = "Show on map only most recent report within 100 meters from same sender"
        Me.chkCheckReportsProximity.UseVisualStyleBackColor = True
        '
        'chkShowExpressAfterForm
        '
        Me.chkShowExpressAfterForm.AutoSize = True
        Me.chkShowExpressAfterForm.Location = New System.Drawing.Point(41, 242)
        Me.chkShowExpressAfterForm.Name = "chkShowExpressAfterForm"
        Me.chkShowExpressAfterForm.Size = New System.Drawing.Size(380, 17)
        Me.chkShowExpressAfterForm.TabIndex = 16
        Me.chkShowExpressAfterForm.Text = "Force Tortatra Express to be shown over web browser after form submission"
        Me.chkShowExpressAfterForm.UseVisualStyleBackColor = True
        '
        'DialogFormSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(435, 529)
        Me.Controls.Add(Me.chkShowExpressAfterForm)
        Me.Controls.Add(Me.chkCheckReportsProximity)
        Me.Controls.Add(Me.chkAttachFormXML)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox4)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogFormSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Form Settings"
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
    Friend WithEvents txtFormPort As TextBox
    Friend WithEvents chkFormAutoOpen As CheckBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents txtFormServer As TextBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents chkSendFormsAsPdf As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkFormAutoOpenReply As CheckBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents chkAttachFormXML As CheckBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents chkCheckReportsProximity As CheckBox
    Friend WithEvents chkShowExpressAfterForm As CheckBox
    Friend WithEvents chkAttachFormXMLSMTP As CheckBox
End Class

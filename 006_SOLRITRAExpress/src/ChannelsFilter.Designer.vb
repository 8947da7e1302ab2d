<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChannelsFilter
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChannelsFilter))
        Me.chkCurrentHourOnly = New System.Windows.Forms.CheckBox()
        Me.lblMinimumQuality = New System.Windows.Forms.Label()
        Me.numMinimumQuality = New System.Windows.Forms.NumericUpDown()
        Me.numMaximumRange = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.numMaximumFrequency = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.numMinimumFrequency = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        CType(Me.numMinimumQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numMaximumRange, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numMaximumFrequency, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numMinimumFrequency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkCurrentHourOnly
        '
        Me.chkCurrentHourOnly.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkCurrentHourOnly.Location = New System.Drawing.Point(63, 164)
        Me.chkCurrentHourOnly.Name = "chkCurrentHourOnly"
        Me.chkCurrentHourOnly.Size = New System.Drawing.Size(180, 32)
        Me.chkCurrentHourOnly.TabIndex = 0
        Me.chkCurrentHourOnly.Text = "Show channels available for the current hour only..."
        Me.chkCurrentHourOnly.UseVisualStyleBackColor = True
        '
        'lblMinimumQuality
        '
        Me.lblMinimumQuality.Location = New System.Drawing.Point(15, 9)
        Me.lblMinimumQuality.Name = "lblMinimumQuality"
        Me.lblMinimumQuality.Size = New System.Drawing.Size(216, 30)
        Me.lblMinimumQuality.TabIndex = 1
        Me.lblMinimumQuality.Text = "Show channels with the following minimum quality. 10 Recommended..."
        '
        'numMinimumQuality
        '
        Me.numMinimumQuality.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numMinimumQuality.Location = New System.Drawing.Point(240, 9)
        Me.numMinimumQuality.Name = "numMinimumQuality"
        Me.numMinimumQuality.Size = New System.Drawing.Size(51, 20)
        Me.numMinimumQuality.TabIndex = 2
        Me.numMinimumQuality.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numMinimumQuality.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'numMaximumRange
        '
        Me.numMaximumRange.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        Me.numMaximumRange.Location = New System.Drawing.Point(240, 49)
        Me.numMaximumRange.Maximum = New Decimal(New Integer() {20000, 0, 0, 0})
        Me.numMaximumRange.Minimum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.numMaximumRange.Name = "numMaximumRange"
        Me.numMaximumRange.Size = New System.Drawing.Size(51, 20)
        Me.numMaximumRange.TabIndex = 4
        Me.numMaximumRange.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numMaximumRange.Value = New Decimal(New Integer() {4000, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(15, 49)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(228, 30)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Show channels to the following maximum range (in kilometers). 4000 KM recommended."
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(63, 211)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(85, 29)
        Me.btnUpdate.TabIndex = 5
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(158, 211)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(85, 29)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'numMaximumFrequency
        '
        Me.numMaximumFrequency.Location = New System.Drawing.Point(240, 88)
        Me.numMaximumFrequency.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.numMaximumFrequency.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.numMaximumFrequency.Name = "numMaximumFrequency"
        Me.numMaximumFrequency.Size = New System.Drawing.Size(51, 20)
        Me.numMaximumFrequency.TabIndex = 8
        Me.numMaximumFrequency.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numMaximumFrequency.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(15, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(216, 30)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Show channels below to the following maximum frequency  (in megahertz). Recommende" & _
            "d 30 Mhz"
        '
        'numMinimumFrequency
        '
        Me.numMinimumFrequency.Location = New System.Drawing.Point(240, 126)
        Me.numMinimumFrequency.Maximum = New Decimal(New Integer() {400, 0, 0, 0})
        Me.numMinimumFrequency.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numMinimumFrequency.Name = "numMinimumFrequency"
        Me.numMinimumFrequency.Size = New System.Drawing.Size(51, 20)
        Me.numMinimumFrequency.TabIndex = 10
        Me.numMinimumFrequency.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numMinimumFrequency.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(15, 126)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(216, 30)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Show channels above to the following minimum frequency  (in megahertz). "
        '
        'ChannelsFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(306, 255)
        Me.Controls.Add(Me.numMinimumFrequency)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.numMaximumFrequency)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.numMaximumRange)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.numMinimumQuality)
        Me.Controls.Add(Me.lblMinimumQuality)
        Me.Controls.Add(Me.chkCurrentHourOnly)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChannelsFilter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Channels Filter"
        CType(Me.numMinimumQuality, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numMaximumRange, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numMaximumFrequency, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numMinimumFrequency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkCurrentHourOnly As System.Windows.Forms.CheckBox
    Friend WithEvents lblMinimumQuality As System.Windows.Forms.Label
    Friend WithEvents numMinimumQuality As System.Windows.Forms.NumericUpDown
    Friend WithEvents numMaximumRange As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents numMaximumFrequency As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents numMinimumFrequency As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class

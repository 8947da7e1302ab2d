<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CreateCsvDlg
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CreateCsvDlg))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.CreateCsvFileName = New System.Windows.Forms.TextBox()
        Me.CreateCsvBrowse = New System.Windows.Forms.Button()
        Me.CreateCsvFileGroup = New System.Windows.Forms.GroupBox()
        Me.CreateCsvFileGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(277, 125)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(135, 118)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(233, 118)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'CreateCsvFileName
        '
        Me.CreateCsvFileName.Location = New System.Drawing.Point(39, 27)
        Me.CreateCsvFileName.Name = "CreateCsvFileName"
        Me.CreateCsvFileName.Size = New System.Drawing.Size(246, 20)
        Me.CreateCsvFileName.TabIndex = 1
        '
        'CreateCsvBrowse
        '
        Me.CreateCsvBrowse.Location = New System.Drawing.Point(316, 26)
        Me.CreateCsvBrowse.Name = "CreateCsvBrowse"
        Me.CreateCsvBrowse.Size = New System.Drawing.Size(75, 20)
        Me.CreateCsvBrowse.TabIndex = 2
        Me.CreateCsvBrowse.Text = "Browse"
        Me.CreateCsvBrowse.UseVisualStyleBackColor = True
        '
        'CreateCsvFileGroup
        '
        Me.CreateCsvFileGroup.Controls.Add(Me.CreateCsvBrowse)
        Me.CreateCsvFileGroup.Controls.Add(Me.CreateCsvFileName)
        Me.CreateCsvFileGroup.Location = New System.Drawing.Point(15, 21)
        Me.CreateCsvFileGroup.Name = "CreateCsvFileGroup"
        Me.CreateCsvFileGroup.Size = New System.Drawing.Size(407, 77)
        Me.CreateCsvFileGroup.TabIndex = 3
        Me.CreateCsvFileGroup.TabStop = False
        Me.CreateCsvFileGroup.Text = "Specify name of CSV file"
        '
        'CreateCsvDlg
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(435, 166)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.CreateCsvFileGroup)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CreateCsvDlg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Specify CSV file for contacts"
        Me.CreateCsvFileGroup.ResumeLayout(False)
        Me.CreateCsvFileGroup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents CreateCsvFileName As TextBox
    Friend WithEvents CreateCsvBrowse As Button
    Friend WithEvents CreateCsvFileGroup As GroupBox
End Class

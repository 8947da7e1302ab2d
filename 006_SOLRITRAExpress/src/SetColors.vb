''' <summary>
''' Dialog for choosing four display colours (foreground and background, for text and for lists)
''' from the names GetSystemColors returns. On load it fills the four combo boxes and shows the
''' current shared colours. Save converts the chosen names back to colours, stores them in the
''' shared variables and in the Properties section of the INI file. Cancel closes without touching
''' either.
''' </summary>
Public Class SetColors

    ''' <summary>
    ''' The lists are filled before the current names are set, so each box can match its text
    ''' against an entry.
    ''' </summary>
    Private Sub SetColors_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call LoadSystemColors()

        cmbForeColorText.Text = clrForeColorText.Name
        cmbBackColorText.Text = clrBackColorText.Name
        cmbForeColorLists.Text = clrForeColorLists.Name
        cmbBackColorLists.Text = clrBackColorLists.Name
    End Sub

    Private Sub LoadSystemColors()
        For Each sColor As String In GetSystemColors()
            cmbForeColorText.Items.Add(sColor)
            cmbBackColorText.Items.Add(sColor)

            cmbForeColorLists.Items.Add(sColor)
            cmbBackColorLists.Items.Add(sColor)
        Next
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Color.FromName returns a colour whose alpha, red, green and blue are all zero when the
        ' text is not a known colour name.
        clrForeColorText = Drawing.Color.FromName(cmbForeColorText.Text)
        clrBackColorText = Drawing.Color.FromName(cmbBackColorText.Text)
        clrForeColorLists = Drawing.Color.FromName(cmbForeColorLists.Text)
        clrBackColorLists = Drawing.Color.FromName(cmbBackColorLists.Text)

        objINIFile.WriteString("Properties", "Fore color text", cmbForeColorText.Text)
        objINIFile.WriteString("Properties", "Back color text", cmbBackColorText.Text)
        objINIFile.WriteString("Properties", "Fore color lists", cmbForeColorLists.Text)
        objINIFile.WriteString("Properties", "Back color lists", cmbBackColorLists.Text)
        objINIFile.Flush()

        ' Setting DialogResult lets a caller of ShowDialog tell Save apart from Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class

''' <summary>
''' Lets the user view and change three page-layout integers kept under the "309 Form" section of
''' the shared INI object. On load, stored values (or built-in defaults) fill the text boxes. Save
''' converts all three boxes first and writes nothing unless every one converts, then flushes and
''' closes with OK. Cancel closes without writing, and the defaults button only refills the boxes,
''' so defaults are stored only after Save.
''' </summary>
Public Class Dialog309PageSize

    ''' <summary>
    ''' These starting values are replaced on load by LoadPageParameters, whose fallbacks match them
    ''' and the defaults button's text.
    ''' </summary>
    Private intLinesPerPage As Integer = 38
    Private intTableColWidth As Integer = 150
    Private intPageWidth As Integer = 1200

    Private Sub Dialog309PageSize_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' *** Load dialog ***
        LoadPageParameters()

        txtLinesPerPage.Text = intLinesPerPage.ToString
        txtPageWidth.Text = intPageWidth.ToString
        txtColWidth.Text = intTableColWidth.ToString

    End Sub

    Private Sub LoadPageParameters()

        intLinesPerPage = objINIFile.GetInteger("309 Form", "Lines Per Page", 38)
        intPageWidth = objINIFile.GetInteger("309 Form", "Page Width", 1200)
        intTableColWidth = objINIFile.GetInteger("309 Form", "Column Width", 150)

    End Sub

    ''' <summary>
    ''' Each box must hold text that CInt can convert, or nothing is saved.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' *** Save parameters and close ***

        Dim intLines, intWidth, intCol As Integer
        Try
            intLines = CInt(txtLinesPerPage.Text.Trim)
            intWidth = CInt(txtPageWidth.Text.Trim)
            intCol = CInt(txtColWidth.Text.Trim)
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Windows.Forms.MessageBox.Show("Please enter a whole number in each box.")
            Return
        End Try

        objINIFile.WriteInteger("309 Form", "Lines Per Page", intLines)
        objINIFile.WriteInteger("309 Form", "Page Width", intWidth)
        objINIFile.WriteInteger("309 Form", "Column Width", intCol)

        objINIFile.Flush()

        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' *** Close form without saving values
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub btnSetDefaultValues_Click(sender As Object, e As EventArgs) Handles btnSetDefaultValues.Click

        ' *** Set default values ***

        txtLinesPerPage.Text = "38"
        txtPageWidth.Text = "1200"
        txtColWidth.Text = "150"
        Refresh()

    End Sub
End Class

' Dialog for choosing which columns of a FormSet are marked for the summary. After load, a
' one-shot timer fills the grid with one row per entry in dicColumns, tagging each row with its
' FormColumn, using column 0 for the check state and column 1 for the name. The menus and cell
' clicks change only the grid. Save copies each check into blnIncludeInSummary and rewrites the
' "Summary Selection" INI section, while Cancel leaves both untouched.
Imports nsoftware.IPWorks
Imports SOLRITRA_Express.clsFormComboEntry
Imports SOLRITRA_Express.clsSerialParams

Public Class SelectSummaryFields
    Inherits System.Windows.Forms.Form

    Private objFormSet As FormSet

    Public Sub New(objFormSetArg As FormSet)
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        objFormSet = objFormSetArg
    End Sub

    Private Sub SelectSummaryFields_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Filling the grid waits until the first tick, after the Load handler has returned.
        tmrStartup.Enabled = True
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Clearing the whole section first means names not present in the grid do not keep old
        ' entries.
        objFormSet.objIniFile.DeleteSection("Summary Selection")

        For Each rowGrid As DataGridViewRow In grdFields.Rows
            Dim objColumn As FormColumn = CType(rowGrid.Tag, FormColumn)
            ' CBool turns an empty cell value (Nothing) into False.
            objColumn.blnIncludeInSummary = CBool(rowGrid.Cells(0).Value)
            objFormSet.objIniFile.WriteBoolean("Summary Selection", objColumn.strName, objColumn.blnIncludeInSummary)
        Next

        ' Flush is called once, after every row has been written.
        objFormSet.objIniFile.Flush()

        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub txtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
        ' Disabled at once, so the rows are added only one time.
        tmrStartup.Enabled = False

        For Each objPair As KeyValuePair(Of String, FormColumn) In objFormSet.dicColumns
            Dim objColumn As FormColumn = objPair.Value
            Dim rowGrid As DataGridViewRow = New DataGridViewRow()
            ' CreateCells builds cells matching the grid's columns, so indexes 0 and 1 exist
            ' before the values are set.
            rowGrid.CreateCells(grdFields)
            rowGrid.Tag = objColumn
            rowGrid.Cells(0).Value = objColumn.blnIncludeInSummary
            rowGrid.Cells(1).Value = objColumn.strName
            grdFields.Rows.Add(rowGrid)
        Next

        ' Clears any selection left by adding rows, so no row starts highlighted.
        For Each rowGrid As DataGridViewRow In grdFields.Rows
            rowGrid.Selected = False
            rowGrid.Cells(0).Selected = False
            rowGrid.Cells(1).Selected = False
        Next
    End Sub

    Private Sub mnuSelectAllFields_Click(sender As Object, e As EventArgs) Handles mnuSelectAllFields.Click
        For Each rowGrid As DataGridViewRow In grdFields.Rows
            rowGrid.Cells(0).Value = True
        Next
    End Sub

    Private Sub mnuSelectNonText_Click(sender As Object, e As EventArgs) Handles mnuSelectNonText.Click
        For Each rowGrid As DataGridViewRow In grdFields.Rows
            ' Both branches assign, so a row holding a Text column is unchecked even if it was
            ' checked before.
            If CType(rowGrid.Tag, FormColumn).enmType <> FormValueType.Text Then
                rowGrid.Cells(0).Value = True
            Else
                rowGrid.Cells(0).Value = False
            End If
        Next
    End Sub

    Private Sub mnuClearAll_Click(sender As Object, e As EventArgs) Handles mnuClearAll.Click
        For Each rowGrid As DataGridViewRow In grdFields.Rows
            rowGrid.Cells(0).Value = False
        Next
    End Sub

    Private Sub grdFields_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdFields.CellContentClick
        ' A RowIndex of -1 means the header was clicked, so it is skipped.
        If e.ColumnIndex = 0 AndAlso e.RowIndex >= 0 Then
            ' The value is flipped directly in the cell. For example, a checked box becomes False,
            ' and Save later reads that value.
            grdFields.Rows(e.RowIndex).Cells(0).Value = Not CBool(grdFields.Rows(e.RowIndex).Cells(0).Value)
            grdFields.Rows(e.RowIndex).Cells(0).Selected = False
        End If
    End Sub
End Class

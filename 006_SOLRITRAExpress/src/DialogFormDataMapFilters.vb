' A Windows Forms dialog that edits how one FormSet filters and colours its map points. Load fills
' the filter-set list, the grid (one row per filterable column, with operator, value and marker
' colour) and the colour, match and date controls from the FormSet. SaveAllValues copies
' everything back into the FormSet and its ini file and rebuilds the "Map Selection" section from
' the grid, and it can also store a named filter set. blnInitializing keeps the change handlers
' quiet while controls are filled in code. Option Compare Text makes every string "=" and Select
' Case here case-insensitive, including filter names, operators and list values.
Option Compare Text

Public Class DialogFormDataMapFilters
    Dim objFormSet As FormSet
    Dim intCurrentRow As Integer = -1
    Dim intCurrentCol As Integer = -1
    ''' <summary>
    ''' Stays True until Load finishes, and is set again while a filter set is switched in. While it
    ''' is True, the checkbox and combo handlers do nothing, so filling controls in code does not
    ''' start a save or a reload.
    ''' </summary>
    Dim blnInitializing As Boolean = True
    ''' <summary>
    ''' Grid column indexes. Column 0 comes from the designer, and InitializeGrid adds the other
    ''' three in this order, so the indexes must match that order.
    ''' </summary>
    Dim intColName As Integer = 0
    Dim intColOperator As Integer = 1
    Dim intColValue As Integer = 2
    Dim intColColor As Integer = 3

    Public Sub New(objFormSetArg As FormSet)
        InitializeComponent()
        ' Every handler reads and writes this FormSet, so it must be set before Load runs.
        objFormSet = objFormSetArg
    End Sub

    Private Sub DialogFormDataMapFilters_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Map Filters for " & objFormSet.strFormName
        ' Filter selections are set up before LoadFilterList. That call can clear strCurrentFilter
        ' when the name is not among the stored sets, and the IsFilterName check below then skips
        ' applying it.
        objFormData.SetupFilterSelections(objFormSet)
        LoadFilterList()
        If objFormData.IsFilterName(objFormSet.strCurrentFilter) Then
            objFormData.SetFormFilter(objFormSet, objFormSet.strCurrentFilter)
        End If
        ' These assignments run while blnInitializing is still True, so the text-field checkbox
        ' handler does not save half-loaded values.
        chkFilterTextFields.Checked = objFormSet.blnFilterTextFields
        chkEnableMapFiltering.Checked = objFormSet.blnEnableMapFilters
        rboMustMatchAll.Checked = objFormSet.blnMustMatchAll
        rboMatchAny.Checked = Not objFormSet.blnMustMatchAll
        EnableFields()
        ' Must come before LoadGrid, which casts cells in the operator, value and colour columns
        ' to combo cells.
        InitializeGrid()
        LoadGrid()
        If objFormData.IsFilterName(objFormSet.strCurrentFilter) Then
            objFormData.SetFormFilter(objFormSet, objFormSet.strCurrentFilter)
        End If
        blnInitializing = False
    End Sub

    Private Sub LoadFilterList()
        ' "(none)" is always item 0. If the current filter name is not among the stored sets
        ' (compared case-insensitively), the dialog falls back to it and clears strCurrentFilter.
        cmbFilterSet.Items.Clear()
        cmbFilterSet.Items.Add("(none)")
        Dim blnSelectedSetFound As Boolean = False
        For Each filter As FilterSet In objFormSet.lstFilterSet
            cmbFilterSet.Items.Add(filter.strFilterName)
            If filter.strFilterName = objFormSet.strCurrentFilter Then blnSelectedSetFound = True
        Next
        If Not blnSelectedSetFound Then
            cmbFilterSet.Text = "(none)"
            objFormSet.strCurrentFilter = ""
        Else
            cmbFilterSet.Text = objFormSet.strCurrentFilter
        End If
        ' Delete is offered only for a name IsFilterName accepts, so "(none)" cannot be deleted.
        If objFormData.IsFilterName(cmbFilterSet.Text) Then
            btnDeleteFilterSet.Enabled = True
        Else
            btnDeleteFilterSet.Enabled = False
        End If
    End Sub

    Private Sub InitializeGrid()
        ' Only the designer's name column exists here. The three combo columns added below become
        ' indexes 1, 2 and 3.
        grdFilters.Columns(intColName).Resizable = DataGridViewTriState.True

        ' Column 1 - operator
        Dim colOperator As New DataGridViewComboBoxColumn
        colOperator.Name = "*"
        colOperator.Width = 45
        colOperator.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        grdFilters.Columns.Add(colOperator)

        ' Column 2 - value for field
        Dim colValue As New DataGridViewComboBoxColumn
        colValue.Name = "Selection Value"
        colValue.Width = 255
        grdFilters.Columns.Add(colValue)

        ' Column 3 - color
        Dim colColor As New DataGridViewComboBoxColumn
        colColor.Name = "Marker Color"
        colColor.Width = 80
        grdFilters.Columns.Add(colColor)

        ' Widths come from the session ini file, which FormClosing writes, not from the FormSet's
        ' own ini file.
        Dim strColWidths As String = objINIFile.GetString("Session Form", "Form map filters column widths", "")
        RestoreColumnWidths(grdFilters, strColWidths)

    End Sub

    Private Sub LoadGrid()
        ' Operators offered to Number columns. MultiValue and Text columns get their own sets
        ' below.
        Dim aryValues() As String = {"<", "<=", "=", ">=", ">"}
        ' Rows are rebuilt from scratch on each call. Only MultiValue and Number columns get a
        ' row, plus Text columns when text filtering is on.
        grdFilters.Rows.Clear()
        For Each kvpair As KeyValuePair(Of String, FormColumn) In objFormSet.dicColumns
            Dim objCol As FormColumn = kvpair.Value
            If objCol.enmType = FormValueType.MultiValue Or objCol.enmType = FormValueType.Number Or (objCol.enmType = FormValueType.Text And objFormSet.blnFilterTextFields) Then
                Dim intNewRow As Integer = grdFilters.Rows.Add
                grdFilters.Rows(intNewRow).Cells(0).Value = objCol.strName
                If objCol.enmType = FormValueType.MultiValue Then
                    ' MultiValue rows offer "=" and "<>". Number rows offer the five relational
                    ' operators. Text rows offer "*" and strNoMatchTextFilter. For example, a
                    ' Number column with operator ">=" and value "5" shows all five operators with
                    ' ">=" selected.
                    DirectCast(grdFilters.Rows(intNewRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add("=")
                    DirectCast(grdFilters.Rows(intNewRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add("<>")
                Else
                    If objCol.enmType = FormValueType.Number Then
                        For Each strSelectOperator In aryValues
                            DirectCast(grdFilters.Rows(intNewRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add(strSelectOperator)
                        Next
                    Else
                        DirectCast(grdFilters.Rows(intNewRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add("*")
                        DirectCast(grdFilters.Rows(intNewRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add(objFormData.strNoMatchTextFilter)
                    End If
                End If
                DirectCast(grdFilters.Rows(intNewRow).Cells(intColOperator), DataGridViewComboBoxCell).Value = objCol.strSelectOperator
                Dim strValue As String = objCol.strSelectValue
                Dim blnFound As Boolean = False
                ' The value combo lists the column's values plus strNoMatch. A stored value that
                ' is not in the list shows as strNoMatch, because a combo cell whose value is not
                ' among its items makes the grid raise a DataError.
                If objCol.enmType = FormValueType.MultiValue Then
                    For Each strItem As String In objCol.lstValues
                        DirectCast(grdFilters.Rows(intNewRow).Cells(intColValue), DataGridViewComboBoxCell).Items.Add(strItem)
                        If strItem = objCol.strSelectValue Then blnFound = True    'case-independent comparison
                    Next
                    If blnFound = False Then
                        strValue = objFormData.strNoMatch
                    End If
                    DirectCast(grdFilters.Rows(intNewRow).Cells(intColValue), DataGridViewComboBoxCell).Items.Add(objFormData.strNoMatch)
                    DirectCast(grdFilters.Rows(intNewRow).Cells(intColValue), DataGridViewComboBoxCell).Value = strValue
                Else
                    ' Number and Text rows swap the value combo for a text box cell so any text
                    ' can be typed. SaveAllValues casts these cells back to
                    ' DataGridViewTextBoxCell.
                    Dim objCellText As New DataGridViewTextBoxCell
                    objCellText.Value = objCol.strSelectValue
                    grdFilters.Rows(intNewRow).Cells(intColValue) = objCellText
                End If

                ' Set color options for column 3
                With DirectCast(grdFilters.Rows(intNewRow).Cells(intColColor), DataGridViewComboBoxCell)
                    ' Colour choices are strNoSelectColor followed by each entry of aryPinColor,
                    ' and the stored colour is selected.
                    .Items.Add(objFormData.strNoSelectColor)
                    For Each objItem In aryPinColor
                        .Items.Add(objItem.strColor)
                    Next
                    .Value = objCol.strColor
                End With
            End If
        Next

        cmbDefaultColor.Text = objFormSet.strDefaultColor
        cmbMultiColor.Text = objFormSet.strMultiColor
        cmbHomeColor.Text = objFormSet.strHomeColor
        rboShowAll.Checked = objFormSet.blnShowAllPoints
        rboShowSelected.Checked = Not objFormSet.blnShowAllPoints
        rboMustMatchAll.Checked = objFormSet.blnMustMatchAll
        rboMatchAny.Checked = Not objFormSet.blnMustMatchAll

        Select Case objFormSet.enmDateLimit
            Case FormMapRangeType.None
                rboDateLimitNone.Checked = True
            Case FormMapRangeType.HoursOld
                rboDateLimitHoursOld.Checked = True
            Case FormMapRangeType.DateRange
                rboDateLimitDateRange.Checked = True
        End Select

        txtDisplayHours.Text = objFormSet.intDisplayHours.ToString
        chkLimitStartDate.Checked = objFormSet.blnLimitStartDateMap
        chkLimitEndDate.Checked = objFormSet.blnLimitEndDateMap
        ' Map dates are kept in UTC and shown in local time. SaveAllValues converts them back with
        ' ToUniversalTime.
        dtpStartDate.Value = objFormSet.dttStartDateMap.ToLocalTime
        dtpStartTime.Value = objFormSet.dttStartDateMap.ToLocalTime
        dtpEndDate.Value = objFormSet.dttEndDateMap.ToLocalTime
        dtpEndTime.Value = objFormSet.dttEndDateMap.ToLocalTime
        EnableFields()
    End Sub

    ''' <summary>
    ''' Builds one row per value of a multi-value column instead of one row per column. A value that
    ''' starts with "(" is appended as is, so "Status" with "Open" gives "Status (Open)" and with
    ''' "(blank)" gives "Status (blank)".
    ''' </summary>
    Private Sub AddMultipleChoiceItem(objCol As FormColumn)
        Dim strSelectedValue As String = objCol.strSelectValue
        Dim blnFound As Boolean = False
        For Each strValue As String In objCol.lstValues
            Dim intRow As Integer = grdFilters.Rows.Add
            If strValue(0) = "(" Then
                grdFilters.Rows(intRow).Cells(0).Value = objCol.strName & " " & strValue
            Else
                grdFilters.Rows(intRow).Cells(0).Value = objCol.strName & " (" & strValue & ")"
            End If
            DirectCast(grdFilters.Rows(intRow).Cells(intColValue), DataGridViewComboBoxCell).Items.Add(strValue)
            If strValue = objCol.strSelectValue Then
                blnFound = True
            End If
            DirectCast(grdFilters.Rows(intRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add("=")
            DirectCast(grdFilters.Rows(intRow).Cells(intColOperator), DataGridViewComboBoxCell).Items.Add("<>")
            DirectCast(grdFilters.Rows(intRow).Cells(intColOperator), DataGridViewComboBoxCell).Value = objCol.strSelectOperator

            ' blnFound is not reset between values, so once the selected value has been seen,
            ' every later row keeps strSelectedValue.
            If Not blnFound Then
                strSelectedValue = objFormData.strNoMatch
            End If

            DirectCast(grdFilters.Rows(intRow).Cells(intColValue), DataGridViewComboBoxCell).Items.Add(objFormData.strNoMatch)
            DirectCast(grdFilters.Rows(intRow).Cells(intColValue), DataGridViewComboBoxCell).Value = strSelectedValue

            ' Add color options for column 3
            DirectCast(grdFilters.Rows(intRow).Cells(intColColor), DataGridViewComboBoxCell).Items.Add(objFormData.strNoSelectColor)
            ' Same colour list as in LoadGrid: the no-colour entry first, then the pin colours.
            For Each objItem In aryPinColor
                DirectCast(grdFilters.Rows(intRow).Cells(intColColor), DataGridViewComboBoxCell).Items.Add(objItem.strColor)
            Next
            DirectCast(grdFilters.Rows(intRow).Cells(intColColor), DataGridViewComboBoxCell).Value = objCol.strColor

        Next
    End Sub


    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Passing False leaves any stored named set untouched. The dialog closes only when the
        ' save succeeds, so a bad value keeps it open with the faulty field focused.
        If SaveAllValues(cmbFilterSet.Text, False) Then   ' Don't save the filter set.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False and shows a message on invalid input or on any exception, and True once
    ''' everything is written and flushed. Only when blnSaveFilterSet is True is the grid also
    ''' stored under strFilterName.
    ''' </summary>
    Private Function SaveAllValues(strFilterName As String, blnSaveFilterSet As Boolean) As Boolean
        Dim strValue As String
        Try
            ' Checked before anything is written, so a non-numeric hours value changes nothing.
            If Not IsNumeric(txtDisplayHours.Text.Trim) Then
                MessageBox.Show("Display Hours not a numeric value", "Bad display hours value", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtDisplayHours.Focus()
                Return False
            End If
            objFormSet.intDisplayHours = Convert.ToInt32(txtDisplayHours.Text.Trim)
            ' Each setting is copied into the FormSet field and written to the ini file right
            ' away. By the time the grid is checked, these settings are already stored.
            objFormSet.objIniFile.WriteInteger("Main", "Display Hours", objFormSet.intDisplayHours)

            objFormSet.blnEnableMapFilters = chkEnableMapFiltering.Checked
            objFormSet.objIniFile.WriteBoolean("Main", "Enable Map Filters", objFormSet.blnEnableMapFilters)
            objFormSet.blnFilterTextFields = chkFilterTextFields.Checked
            objFormSet.objIniFile.WriteBoolean("Main", "Filter text fields", objFormSet.blnFilterTextFields)
            objFormSet.blnMustMatchAll = rboMustMatchAll.Checked
            objFormSet.objIniFile.WriteBoolean("Main", "Must Match All", objFormSet.blnMustMatchAll)
            objFormSet.strDefaultColor = cmbDefaultColor.Text
            objFormSet.objIniFile.WriteString("Color", "Default color", objFormSet.strDefaultColor)
            objFormSet.strMultiColor = cmbMultiColor.Text
            objFormSet.objIniFile.WriteString("Color", "Multiple color", objFormSet.strMultiColor)
            objFormSet.strHomeColor = cmbHomeColor.Text
            objFormSet.objIniFile.WriteString("Color", "Home color", objFormSet.strHomeColor)
            objFormSet.blnShowAllPoints = rboShowAll.Checked
            objFormSet.objIniFile.WriteBoolean("Selection", "Show All", objFormSet.blnShowAllPoints)


            If rboDateLimitDateRange.Checked Then
                objFormSet.enmDateLimit = FormMapRangeType.DateRange
            ElseIf rboDateLimitHoursOld.Checked Then
                objFormSet.enmDateLimit = FormMapRangeType.HoursOld
            Else
                objFormSet.enmDateLimit = FormMapRangeType.None
            End If
            ' The enum is written as its integer value.
            objFormSet.objIniFile.WriteInteger("Main", "Date Limit Map", objFormSet.enmDateLimit)

            objFormSet.blnLimitStartDateMap = chkLimitStartDate.Checked
            objFormSet.objIniFile.WriteBoolean("Main", "Limit Start Date Map", objFormSet.blnLimitStartDateMap)
            objFormSet.blnLimitEndDateMap = chkLimitEndDate.Checked
            objFormSet.objIniFile.WriteBoolean("Main", "Limit End Date Map", objFormSet.blnLimitEndDateMap)

            ' The date picker's date and the time picker's time are merged, then stored in UTC.
            objFormSet.dttStartDateMap = CombineDateTime(dtpStartDate.Value, dtpStartTime.Value).ToUniversalTime
            objFormSet.objIniFile.WriteDateTime("Main", "Start Date Map", objFormSet.dttStartDateMap)
            objFormSet.dttEndDateMap = CombineDateTime(dtpEndDate.Value, dtpEndTime.Value).ToUniversalTime
            objFormSet.objIniFile.WriteDateTime("Main", "End Date Map", objFormSet.dttEndDateMap)
            ' Number rows are checked before any selection is cleared, so a bad value leaves the
            ' stored selections as they were.
            grdFilters.CommitEdit(DataGridViewDataErrorContexts.Commit)
            grdFilters.EndEdit()
            For intCheckRow As Integer = 0 To grdFilters.Rows.Count - 1
                Dim strCheckName As String = grdFilters.Rows(intCheckRow).Cells(intColName).Value
                If objFormSet.dicColumns.ContainsKey(strCheckName) AndAlso objFormSet.dicColumns(strCheckName).enmType = FormValueType.Number Then
                    Try
                        ' A cell whose value cannot be read as a text box cell counts as empty.
                        ' Empty means no selection and passes the check below.
                        strValue = CStr(DirectCast(grdFilters.Rows(intCheckRow).Cells(intColValue), DataGridViewTextBoxCell).Value).Trim
                    Catch
                        strValue = ""
                    End Try
                    If strValue <> "" AndAlso Not CheckNumeric(strValue) Then
                        MessageBox.Show("Error: The value entered for """ & strCheckName & """ (row " & (intCheckRow + 1).ToString & ") isn't a number", "Invalid value entered", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ' Focus goes to the bad cell and editing starts so the user can correct it
                        ' at once.
                        grdFilters.CurrentCell = grdFilters.Rows(intCheckRow).Cells(intColValue)
                        grdFilters.BeginEdit(True)
                        Return False
                    End If
                End If
            Next

            ' Reset all field colors to "None"
            For Each kvpair As KeyValuePair(Of String, FormColumn) In objFormSet.dicColumns
                ' Every column is cleared, including ones without a row (such as Text columns
                ' while text filtering is off). Those columns end up with no colour and no value
                ' after the save.
                kvpair.Value.strColor = objFormData.strNoSelectColor
                kvpair.Value.strSelectValue = ""
            Next

            ' The section is rebuilt from the grid, so columns no longer selected leave no old
            ' entry behind.
            objFormSet.objIniFile.DeleteSection("Map Selection")

            ' Commits a cell still being edited so its typed text is part of the values read
            ' below.
            grdFilters.CommitEdit(DataGridViewDataErrorContexts.Commit)
            grdFilters.EndEdit()

            For intFilterRow As Integer = 0 To grdFilters.Rows.Count - 1
                Dim strName As String = grdFilters.Rows(intFilterRow).Cells(intColName).Value
                If objFormSet.dicColumns.ContainsKey(strName) Then
                    Dim objCol As FormColumn = objFormSet.dicColumns(strName)
                    Dim strOperator As String = DirectCast(grdFilters.Rows(intFilterRow).Cells(intColOperator), DataGridViewComboBoxCell).Value
                    If objCol.enmType = FormValueType.MultiValue Then
                        strValue = DirectCast(grdFilters.Rows(intFilterRow).Cells(intColValue), DataGridViewComboBoxCell).Value
                    Else
                        If objCol.enmType = FormValueType.Number Then
                            Try
                                strValue = CStr(DirectCast(grdFilters.Rows(intFilterRow).Cells(intColValue), DataGridViewTextBoxCell).Value).Trim
                            Catch
                                strValue = ""
                            End Try
                            ' Repeats the earlier number check. An empty value is kept and saved
                            ' as no selection.
                            If strValue = "" OrElse CheckNumeric(strValue) Then
                            Else
                                MessageBox.Show("Error: The value entered for """ & strName & """ (row " & (intFilterRow + 1).ToString & ") isn't a number", "Invalid value entered", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                grdFilters.CurrentCell = grdFilters.Rows(intFilterRow).Cells(intColValue)
                                grdFilters.BeginEdit(True)
                                Return False
                            End If
                        Else
                            Try
                                ' Text values are trimmed. A cell that cannot be read counts as
                                ' empty.
                                strValue = CStr(DirectCast(grdFilters.Rows(intFilterRow).Cells(intColValue), DataGridViewTextBoxCell).Value).Trim
                            Catch
                                strValue = ""
                            End Try
                        End If
                    End If
                    Dim strColor As String = DirectCast(grdFilters.Rows(intFilterRow).Cells(intColColor), DataGridViewComboBoxCell).Value
                    objFormSet.dicColumns(strName).strSelectOperator = strOperator
                    objFormSet.dicColumns(strName).strSelectValue = strValue
                    objFormSet.dicColumns(strName).strColor = strColor
                    ' Rows showing strNoMatch are dropped from the ini file. Empty Number or Text
                    ' values are still written. An entry is value, colour and operator code joined
                    ' by "|", so value "5", colour C and ">=" give "5|C|GE".
                    If strValue <> objFormData.strNoMatch Then
                        Dim strEntries As String = strValue & "|" & strColor & "|"
                        ' The comparison is case-insensitive. An operator matching no Case (for
                        ' example an empty cell) leaves the entry ending in "|".
                        Select Case strOperator
                            Case "<"
                                strEntries &= "LT"
                            Case "<="
                                strEntries &= "LE"
                            Case "="
                                strEntries &= "EQ"
                            Case "<>"
                                strEntries &= "NE"
                            Case ">="
                                strEntries &= "GE"
                            Case ">"
                                strEntries &= "GT"
                            Case "*"
                                strEntries &= "STAR"
                            Case objFormData.strNoMatchTextFilter
                                strEntries &= "NOTSTAR"
                        End Select
                        objFormSet.objIniFile.WriteString("Map Selection", strName, strEntries)
                    End If
                End If
            Next
        Catch
            ' Any exception in the block ends here. Whatever was written before it stays in the
            ' FormSet and the ini file.
            MessageBox.Show("Error saving filters: " & Err.Description)
            Return False
        End Try

        ' Only a name IsFilterName accepts is recorded as the current filter; any other name is
        ' stored as "". The set itself is stored only when blnSaveFilterSet is True.
        If objFormData.IsFilterName(strFilterName) Then
            If blnSaveFilterSet Then
                objFormData.StoreFilterSet(objFormSet, strFilterName)
            End If
        Else
            strFilterName = ""
        End If
        objFormSet.objIniFile.WriteString("Main", "Current Filter", strFilterName)
        objFormSet.Flush()
        Return True
    End Function

    Private Sub btnClearAllSelections_Click(sender As Object, e As EventArgs) Handles btnClearAllSelections.Click
        ' Only the grid and the match radio buttons change here. Nothing reaches the FormSet or
        ' the ini file until Save.
        grdFilters.EndEdit()

        For intFilterRow As Integer = 0 To grdFilters.Rows.Count - 1
            Dim strName As String = grdFilters.Rows(intFilterRow).Cells(intColName).Value
            If objFormSet.dicColumns.ContainsKey(strName) Then
                If objFormSet.dicColumns(strName).enmType = FormValueType.MultiValue Then
                    DirectCast(grdFilters.Rows(intFilterRow).Cells(intColValue), DataGridViewComboBoxCell).Value = objFormData.strNoMatch
                Else
                    DirectCast(grdFilters.Rows(intFilterRow).Cells(intColValue), DataGridViewTextBoxCell).Value = ""
                End If
            End If
            ' The colour is reset on every row, even one whose name is no longer a key in
            ' dicColumns.
            DirectCast(grdFilters.Rows(intFilterRow).Cells(intColColor), DataGridViewComboBoxCell).Value = objFormData.strNoSelectColor
        Next
        rboMatchAny.Checked = True
    End Sub

    Private Sub chkFilterOnText_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterTextFields.CheckedChanged
        If blnInitializing Then Exit Sub
        ' Saves first so edits in the current rows are kept. LoadGrid then adds or drops the Text
        ' rows to match the new setting. If the save fails, the grid is left as it was.
        If SaveAllValues(cmbFilterSet.Text, False) Then LoadGrid()
    End Sub

    Private Sub btnCreateFilterSet_Click(sender As Object, e As EventArgs) Handles btnCreateFilterSet.Click
        ' The dialog gets the existing sets. The new set is created only when it returns OK with a
        ' name IsFilterName accepts.
        Dim dlg As New DialogGetFilterSetName("", objFormSet.lstFilterSet)
        Dim result As DialogResult = dlg.ShowDialog
        Dim strName As String = dlg.strFilterName
        If result = DialogResult.OK And objFormData.IsFilterName(strName) Then
            ' Set before saving so LoadFilterList finds the new name and selects it rather than
            ' falling back to "(none)".
            objFormSet.strCurrentFilter = strName
            If SaveAllValues(strName, True) Then
                LoadFilterList()
                ' Setting SelectedIndex raises SelectedIndexChanged, which reapplies the stored
                ' set and reloads the grid.
                SelectFilterSet(strName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the name to the combo if it is missing, then selects it. Matching is case-insensitive,
    ''' so with items "(none)", "A", "B", the name "b" selects index 2.
    ''' </summary>
    Private Sub SelectFilterSet(strName As String)
        Dim blnFound As Boolean = False
        For Each objName In cmbFilterSet.Items
            If objName = strName Then
                blnFound = True
                Exit For
            End If
        Next
        If Not blnFound Then
            cmbFilterSet.Items.Add(strName)
        End If

        Dim intItemIndex As Integer = 0
        For Each objName In cmbFilterSet.Items
            If objName = strName Then Exit For
            intItemIndex += 1
        Next

        cmbFilterSet.SelectedIndex = intItemIndex
    End Sub

    Private Sub btnDeleteFilterSet_Click(sender As Object, e As EventArgs) Handles btnDeleteFilterSet.Click
        Dim strFilterName As String = cmbFilterSet.Text.Trim
        If MessageBox.Show("Remove filter set " & strFilterName & "?", "Confirm deleting filter", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            ' LoadFilterList then shows "(none)" and clears the current filter if the name is no
            ' longer among the FormSet's sets.
            objFormData.RemoveFilterSet(objFormSet, strFilterName)
            LoadFilterList()
        End If
    End Sub

    Private Sub cmbFilterSet_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFilterSet.SelectedIndexChanged
        If blnInitializing Then Exit Sub
        ' Raising the flag here stops the text-field checkbox handler from saving the old grid
        ' over the filter just applied when the checkbox is set below.
        blnInitializing = True

        Dim strSelectedFilter As String = cmbFilterSet.Text.Trim
        objFormData.SetFormFilter(objFormSet, strSelectedFilter)
        chkFilterTextFields.Checked = objFormSet.blnFilterTextFields

        ' The grid is rebuilt from the column values that SetFormFilter just applied.
        LoadGrid()

        If objFormData.IsFilterName(strSelectedFilter) Then
            btnDeleteFilterSet.Enabled = True
        Else
            btnDeleteFilterSet.Enabled = False
        End If
        blnInitializing = False
    End Sub

    Private Sub rboDateLimitDateRange_CheckedChanged(sender As Object, e As EventArgs) Handles rboDateLimitDateRange.CheckedChanged
        ' CheckedChanged fires on both the radio that gains and the one that loses the check.
        ' Choosing "none" therefore still refreshes the fields through one of these two handlers.
        EnableFields()
    End Sub

    Private Sub rboDateLimitHoursOld_CheckedChanged(sender As Object, e As EventArgs) Handles rboDateLimitHoursOld.CheckedChanged
        EnableFields()
    End Sub

    Private Sub EnableFields()
        ' Date controls are enabled only under a date range, and each pair only when its limit box
        ' is checked. For example, a date range with only the start limit on enables the start
        ' pickers and leaves the end pickers and the hours box disabled.
        Dim blnLimitDateRange As Boolean = rboDateLimitDateRange.Checked
        chkLimitStartDate.Enabled = blnLimitDateRange
        Dim blnEnableStartDate As Boolean = blnLimitDateRange And chkLimitStartDate.Checked
        dtpStartDate.Enabled = blnEnableStartDate
        dtpStartTime.Enabled = blnEnableStartDate
        lblStartTime.Enabled = blnEnableStartDate
        chkLimitEndDate.Enabled = blnLimitDateRange
        Dim blnEnableEndDate As Boolean = blnLimitDateRange And chkLimitEndDate.Checked
        dtpEndDate.Enabled = blnEnableEndDate
        dtpEndTime.Enabled = blnEnableEndDate
        lblEndTime.Enabled = blnEnableEndDate

        ' Hours are editable only when the hours-old limit is selected.
        txtDisplayHours.Enabled = rboDateLimitHoursOld.Checked
    End Sub

    Private Sub chkLimitStartDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitStartDate.CheckedChanged
        EnableFields()
    End Sub

    Private Sub chkLimitEndDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitEndDate.CheckedChanged
        EnableFields()
    End Sub

    Private Sub DialogFormDataMapFilters_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs on every close, including Cancel, so column widths are kept even when the filter
        ' changes are discarded.
        objINIFile.WriteString("Session Form", "Form map filters column widths", SaveColumnWidths(grdFilters))
    End Sub
End Class

Option Compare Text
Option Explicit On
Option Strict On

Public Class DialogFormDataSummary
	Private objFormSet As FormSet
	Private strSummary As String
	''' <summary>
	''' This keeps the filter handler from saving or reloading while the first summary is still
	''' being built.
	''' </summary>
	Private blnInitializing As Boolean = True
	Private lstMapFormData As List(Of FormRecord)

	Public Sub New(objFormSetArg As FormSet)
		InitializeComponent()
		objFormSet = objFormSetArg
	End Sub

	Private Sub DialogFormDataSummary_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Text = "Summary of " & objFormSet.strFormName
		' The work runs on a timer tick so the dialog can appear before the wait cursor and the
		' slow build.
		tmrStartup.Enabled = True
	End Sub

	Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick
		Dim lst As List(Of FormRecord)

		' Disabling first makes each enable produce exactly one rebuild. The filter handler
		' re-enables it to reload records.
		tmrStartup.Enabled = False
		Me.Cursor = Cursors.WaitCursor

		' Determine if we'll filter records with current map selections
		objFormData.SetupFilterSelections(objFormSet)
		If objFormSet.blnFilterSummary Then
			mnuFilter.Text = "Use only reports matching map filters"
			lst = objFormData.GetMappingRecords(objFormSet, True, True)

			' Filter records by map selection
			lstMapFormData = New List(Of FormRecord)
			For Each objRec As FormRecord In lst
				' Only records that would show a marker under the current map filters are kept.
				If objFormData.CheckFormDataSelected(objRec, objFormSet).blnShowMarker Then
					lstMapFormData.Add(objRec)
				End If
			Next
		Else
			mnuFilter.Text = "Use all reports"
			' Get all records
			lstMapFormData = objFormData.GetMappingRecords(objFormSet, False, True)
		End If

		strSummary = CreateSummary()
		txtSummary.Text = strSummary

		Me.Cursor = Cursors.Default
		blnInitializing = False
	End Sub

	Private Function CreateSummary() As String
		Dim intTotal As Integer = lstMapFormData.Count
		Dim intSHARES_MARS As Integer = 0
		Dim intEmail As Integer = 0
		Dim intAmateur As Integer
		Dim dblPercent As Double
		Dim sbSum As New System.Text.StringBuilder
		Dim k As Integer

		' Count amateur, SHARES & MARS, and e-mail counts
		For Each objRec As FormRecord In lstMapFormData
			' An address is tested first, so it is never counted as a SHARES or MARS callsign.
			If objRec.strSender.Contains("@") Then
				intEmail += 1
			ElseIf objSELSALORInterop.IsSHARESorMARScallsign(objRec.strSender) Then
				intSHARES_MARS += 1
			End If
		Next
		' Amateur is the remainder: every sender that is neither an address nor a SHARES or MARS
		' callsign.
		intAmateur = intTotal - (intSHARES_MARS + intEmail)

		sbSum.AppendLine("----  Summary of " & objFormSet.strFormName & "  ----")
		sbSum.AppendLine()
		sbSum.AppendLine("Number of unique reports: " & intTotal.ToString("N0"))
		dblPercent = If(intTotal > 0, (100.0 * intAmateur) / intTotal, 0.0)
		sbSum.AppendLine("Reports from amateur radio callsigns: " & intAmateur.ToString("N0") & " (" & dblPercent.ToString("0.00") & "%)")
		dblPercent = If(intTotal > 0, (100.0 * intSHARES_MARS) / intTotal, 0.0)
		sbSum.AppendLine("Reports from SHARES & MARS callsigns: " & intSHARES_MARS.ToString("N0") & " (" & dblPercent.ToString("0.00") & "%)")
		dblPercent = If(intTotal > 0, (100.0 * intEmail) / intTotal, 0.0)
		sbSum.AppendLine("Reports from external e-mail addresses: " & intEmail.ToString("N0") & " (" & dblPercent.ToString("0.00") & "%)")

		' Tally all values of multi-line text field
		CollectTextFields()

		' Now go through the columns that will be included in the summary
		For Each kvpColumn As KeyValuePair(Of String, FormColumn) In objFormSet.dicColumns
			Dim objCol As FormColumn = kvpColumn.Value
			With objCol
				If .blnIncludeInSummary Then
					If .enmType = FormValueType.MultiValue Then
						sbSum.AppendLine()
						sbSum.AppendLine(.strName)
						' Count the different multi-value choices             
						With objCol
							' The sort is done in place, so the column keeps this order afterward.
							.lstValues.Sort(StringComparer.OrdinalIgnoreCase)
							For Each strValue As String In .lstValues
								' Option Compare Text makes this = ignore case, so a stored "yes"
								' still counts toward the listed choice "Yes". The same applies to
								' the label match.
								k = CountMatches(objCol, strValue)
								If intTotal > 0 Then
									' Percent is of all reports, not of answers. A report holding
									' several choices counts once per choice, so the lines can add
									' up to more than 100.
									dblPercent = (100.0 * k) / intTotal
								Else
									dblPercent = 0.0
								End If
								' The count is right-aligned in six places, e.g. 42 becomes "
								' 42". The fixed-width font keeps the columns lined up.
								sbSum.AppendLine(String.Format("{0,6:#####0}", k) & "  (" & FormatFloat(dblPercent, 5, 1) & " %)  --  " & strValue)
							Next
						End With
					ElseIf objCol.enmType = FormValueType.Number Then
						sbSum.AppendLine()
						sbSum.AppendLine(objCol.strName)
						sbSum.AppendLine("  " & MakeNumericSummary(objCol))
					Else
						' In order to prevent some enormous multi-line text field from
						' overflowing a fixed-length buffer for the number of all possible 
						' responses, tally only the responses actually given
						sbSum.AppendLine()
						sbSum.AppendLine(objCol.strName)

						' Tally how many different responses were given
						If objCol.dicTextCount IsNot Nothing AndAlso objCol.dicTextCount.Count > 0 Then
							Dim intTotalHits As Integer = 0
							For Each kvpItem As KeyValuePair(Of String, ClassTextCount) In objCol.dicTextCount
								intTotalHits += kvpItem.Value.intCount
							Next

							' Summarize from the dictionary
							If intTotalHits > 0 Then
								Dim intHits As Integer
								For Each kvpItem As KeyValuePair(Of String, ClassTextCount) In objCol.dicTextCount
									With kvpItem.Value
										intHits = .intCount
										If intTotalHits > 0 Then
											' Unlike choice fields, text percentages are of all
											' answers given, so they add up to about 100.
											dblPercent = (100.0 * intHits) / intTotalHits
										Else
											dblPercent = 0.0
										End If
										sbSum.AppendLine(String.Format("{0,6:#####0}", intHits) & "  (" & FormatFloat(dblPercent, 5, 1) & " %)  --  " & .strValue)
									End With
								Next
							End If
						End If
					End If
				End If
			End With
		Next

		' Time range of reports
		If lstMapFormData.Count > 0 Then
			' If we have records, search for earlier and later records
			Dim dttEarlier As Date = Date.MaxValue
			Dim dttLater As Date = Date.MinValue
			For Each objRow As FormRecord In lstMapFormData
				With objRow
					If (.dttDate < dttEarlier) Then dttEarlier = .dttDate
					If (.dttDate > dttLater) Then dttLater = .dttDate
				End With
			Next
			sbSum.AppendLine()
			sbSum.AppendLine("Date-time of first report: " & FormatDateDash(dttEarlier, False) & " UTC")
			sbSum.AppendLine("Date-time of last report:  " & FormatDateDash(dttLater, False) & " UTC")
		End If

		' Tell if we added date limits
		Call CheckDateLimit(sbSum)

		' Indicate if we filtered available records by map selections
		If objFormSet.blnFilterSummary Then
			sbSum.AppendLine()
			sbSum.AppendLine("This summary contains only reports selected by map filters.")
		End If

		sbSum.AppendLine()
		sbSum.AppendLine("This summary was prepared by " & strMyCallsign & " at " & FormatDateDash(Date.UtcNow, False) & " UTC")

		Return sbSum.ToString
	End Function

	Private Sub CollectTextFields()
		'-------------------------------------------------------
		' Tally all the values in a multi-line text field.  This
		' can have lots of lines, so tally them with a dictionary.
		' Show only those that we present.
		'-------------------------------------------------------
		Dim strValueLower As String

		For Each kvpColumn As KeyValuePair(Of String, FormColumn) In objFormSet.dicColumns
			Dim objCol As FormColumn = kvpColumn.Value
			If objCol.enmType = FormValueType.Text AndAlso objCol.blnIncludeInSummary Then
				' The tally is rebuilt on every call, so counts from an earlier filter or field
				' choice never carry over. The key is the trimmed lowercase text, so "Fire" and
				' "fire " merge. The first spelling seen is the one shown, and output follows the
				' sorted lowercase keys.
				objCol.dicTextCount = New SortedDictionary(Of String, ClassTextCount)
				' Loop through selected records
				For Each objRec As FormRecord In lstMapFormData
					' Loop through values in record
					For Each fvValue As FormValue In objRec.lstValues
						If fvValue.strLabel = objCol.strName Then
							' Count it
							strValueLower = fvValue.strValue.Trim.ToLower
							' Blank answers and a lone "-" are not tallied.
							If strValueLower <> "" And strValueLower <> "-" Then
								If objCol.dicTextCount.ContainsKey(strValueLower) Then
									objCol.dicTextCount(strValueLower).intCount += 1
								Else
									Dim objCount As New ClassTextCount
									Dim strFields As String = fvValue.strValue.Trim
									' If it's a state, two letters capitalized
									If objCol.strName.ToLower.StartsWith("state") And strFields.Length <= 2 Then
										strFields = strFields.ToUpper
									Else
										' Otherwise, Capitalize the first character
										If strFields.Length > 2 AndAlso Char.IsLower(strFields(0)) Then
											strFields = strFields.Substring(0, 1).ToUpper & strFields.Substring(1)
										End If
									End If
									objCount.strValue = strFields
									objCount.intCount = 1
									objCol.dicTextCount.Add(strValueLower, objCount)
								End If
							End If
						End If
					Next
				Next
			End If
		Next
	End Sub

	Private Sub CheckDateLimit(sbSum As System.Text.StringBuilder)
		' See if we're limited by date
		Select Case objFormSet.enmDateLimit
			Case FormMapRangeType.HoursOld
				' Only 1 to 998 hours add a line. For example, 24 reports records since the
				' current UTC time less a day.
				If objFormSet.intDisplayHours > 0 And objFormSet.intDisplayHours < 999 Then
					sbSum.AppendLine()
					Dim dttDateHours As DateTime = Date.UtcNow.AddHours(-objFormSet.intDisplayHours)
					sbSum.AppendLine("This summary is limited to records received since " & FormatDateDash(dttDateHours, False) & " UTC")
				End If
			Case FormMapRangeType.DateRange
				If objFormSet.blnLimitStartDateMap And objFormSet.blnLimitEndDateMap Then
					sbSum.AppendLine()
					' Map date limits are shown in local time, while report times above are in
					' UTC.
					sbSum.AppendLine("This summary is limited to records received between " &
						FormatDateDash(objFormSet.dttStartDateMap.ToLocalTime, False) & " and " &
						FormatDateDash(objFormSet.dttEndDateMap.ToLocalTime, False) & " (local time)")
				ElseIf objFormSet.blnLimitStartDateMap Then
					sbSum.AppendLine()
					sbSum.AppendLine("This summary is limited to records received since " &
						FormatDateDash(objFormSet.dttStartDateMap.ToLocalTime, False) & " (local time)")
				ElseIf objFormSet.blnLimitEndDateMap Then
					sbSum.AppendLine()
					sbSum.AppendLine("This summary is limited to records received before " &
						FormatDateDash(objFormSet.dttEndDateMap.ToLocalTime, False) & " (local time)")
				End If
		End Select
	End Sub

	Private Function CountMatches(objCol As FormColumn, strSelectedValue As String) As Integer
		' Count the people with whatever is selected for a multiple valued column
		Dim intMatches As Integer = 0

		For Each objRec As FormRecord In lstMapFormData
			For Each objValue As FormValue In objRec.lstValues
				If objValue.strLabel = objCol.strName AndAlso objValue.strValue = strSelectedValue Then
					intMatches += 1
				End If
			Next
		Next

		Return intMatches
	End Function

	Private Function MakeNumericSummary(objCol As FormColumn) As String
		' Accumulate and return a string summarizing range and average of numeric data
		Dim dblMin As Double = 1.0E+20
		Dim dblMax As Double = -1.0E+20
		Dim dblSum As Double = 0.0
		Dim intCount As Integer = 0
		Dim intDecimals As Integer = 0
		Dim dblAverage As Double

		For Each objRec As FormRecord In lstMapFormData
			For Each objValue As FormValue In objRec.lstValues
				' Values that fail conversion are skipped and not counted.
				If objValue.strLabel = objCol.strName AndAlso (objValue.strValue <> "" And IsNumeric(objValue.strValue)) Then
					' Try to convert form value to a number
					Try
						Dim dblTemp As Double = ConvertStringToDouble(objValue.strValue, "")
						intCount += 1
						dblSum += dblTemp
						If dblTemp < dblMin Then dblMin = dblTemp
						If dblTemp > dblMax Then dblMax = dblTemp
						Dim intTempDecimal As Integer = CountDecimalPlaces(dblTemp)
						If intTempDecimal > intDecimals Then intDecimals = intTempDecimal
					Catch ex As Exception
						' Ignore bad numbers
					End Try
				End If
			Next
		Next

		' With no values this is 0.0 / 0, which yields NaN rather than throwing. The count test
		' below keeps it from being shown.
		dblAverage = dblSum / intCount
		If intCount > 0 Then
			' The average gets two more decimals than the most precise value. For example, 2.5 and
			' 3.25 give min and max at 2 places and the average at 4.
			Return "Minimum: " & FormatFloat(dblMin, 0, intDecimals) & ",  Maximum: " & FormatFloat(dblMax, 0, intDecimals) &
				",  Average: " & FormatFloat(dblAverage, 0, intDecimals + 2)
		Else
			Return "(No values)"
		End If
	End Function

	Private Function CountDecimalPlaces(dblValue As Double) As Integer
		' Count the decimal places in a value.  Zeros to the right of a decimal point don't count.
		Dim strTemp As String = dblValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
		' Only "." counts as the separator. For example, 12.5 gives "12.5", the point is at 2, k
		' stays 4, and the result is 1.
		Dim intDecimalLoc As Integer = strTemp.IndexOf("."c)
		If intDecimalLoc < 0 Then Return 0
		Dim k As Integer = strTemp.Length
		Do While k > intDecimalLoc AndAlso strTemp(k - 1) = "0"c
			k -= 1
		Loop
		Return k - intDecimalLoc - 1
	End Function

	Private Sub mnuPrint_Click(sender As Object, e As EventArgs) Handles mnuPrint.Click
		Call PrintText(strSummary, "")
	End Sub

	Private Sub mnuCopyToClipboard_Click(sender As Object, e As EventArgs) Handles mnuCopyToClipboard.Click
		Try
			My.Computer.Clipboard.SetText(strSummary)
			MessageBox.Show("Summary of " & objFormSet.strFormName & " copied to the clipboard")
		Catch
			MessageBox.Show("Error copying summary to clipboard: " & Err.Description)
		End Try
	End Sub

	Private Sub mnuFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles mnuFilter.SelectedIndexChanged
		If Not blnInitializing Then
			If mnuFilter.Text = "Use all reports" Then
				objFormSet.blnFilterSummary = False
			Else
				objFormSet.blnFilterSummary = True
			End If
			' Save the current setting for next form launch
			objFormSet.objIniFile.WriteBoolean("Main", "Filter Summary", objFormSet.blnFilterSummary)
			tmrStartup.Enabled = True
		End If
	End Sub

	' Allow user to select which fields to include in the summary
	Private Sub mnuSelectFields_Click(sender As Object, e As EventArgs) Handles mnuSelectFields.Click
		Dim frm As New SelectSummaryFields(objFormSet)
		' Cancel leaves the summary as it was. OK rebuilds from the records already loaded,
		' without reloading them.
		If frm.ShowDialog = DialogResult.OK Then
			Me.Cursor = Cursors.WaitCursor
			strSummary = CreateSummary()
			txtSummary.Text = strSummary
			Me.Cursor = Cursors.Default
		End If
		frm.Dispose()
	End Sub

End Class

Option Compare Text

''' <summary>
''' Edits the AutoPollEntry passed in by the caller in place. The caller gets DialogResult OK only
''' when Save passes validation.
''' </summary>
Public Class DialogAddPollingSession

	' ***********************************************************************************************
	' *
	' * Purpose:		Lets the user set the polling and interval for frequencies used by radio-only stations
	' *				or ordinary hosts.
	' *
	' ***********************************************************************************************

	Private intColCallsign As Integer = 0
	Private intColGridSquare As Integer = 1
	Private intColFrequency As Integer = 2
	Private intColMode As Integer = 3
	Private intColHours As Integer = 4
	Private intColServiceCode As Integer = 5
	Private intColQuality As Integer = 6

	Private objPoll As AutoPollEntry
	Private blnRadioOnly As Boolean = False
	''' <summary>
	''' The first LoadSOLRITRAList clears the callsign and frequency boxes. This flag lets that first
	''' call restore the entry's values once.
	''' </summary>
	Private blnFirstTime As Boolean = True
	Private intNumChannels As Integer = 0
	Public Sub New(ByVal intModesArg() As Integer, ByVal objPollArg As AutoPollEntry)

		' This call is required by the designer.
		InitializeComponent()

		intModes = intModesArg
		objPoll = objPollArg

		' Add any initialization after the InitializeComponent() call.

	End Sub
	Private dicAvailableMPS As SortedDictionary(Of String, MPSinfo) = Nothing
	Private intModes() As Integer
	Private Sub DialogAddPollingSession_Load(sender As Object, e As EventArgs) Handles MyBase.Load

		If dicAvailableMPS Is Nothing Then dicAvailableMPS = LoadAvailableMPS(False)

		' If we don't yet have a list of channels, open it
		If dicHFChannels Is Nothing Then
			Dim strError As String = LoadHFChannels(intModes)
			If strError <> "" Then
				MessageBox.Show(strError, "Channels file", MessageBoxButtons.OK, MessageBoxIcon.Error)
				DialogResult = System.Windows.Forms.DialogResult.Cancel
				Close()
				Return
			End If
		End If

		' This must run after the channels load. Setting the session type fires LoadSOLRITRAList, which
		' reads dicHFChannels.
		ShowDefaultEntry()
	End Sub
	Private Sub ShowDefaultEntry()

		If objPoll Is Nothing OrElse objPoll.strCallsign Is Nothing Then
			cmbSessionType.Text = "Tortatra CMS"
			cmbCallsign.Text = "(Auto)"
			cmbFrequency.Text = "(Auto)"
		Else
			' The callsign is set before the frequency. Changing the callsign refills the
			' frequency list and resets it to "(Auto)".
			cmbCallsign.Text = objPoll.strCallsign
			If objPoll.strFrequency = "(Auto)" Then
				cmbFrequency.Text = "(Auto)"
			Else
				' Uses the same "0.000" format padded to 9 as LoadHFChannels, so the text matches
				' a list item. For example, "7101500" becomes " 7101.500".
				cmbFrequency.Text = Format((ConvertStringToDouble(objPoll.strFrequency, "Add polling session 1") / 1000), "0.000").PadLeft(9)
			End If
			If objPoll.blnRadioOnly Then
				cmbSessionType.Text = "Radio-only"
			Else
				cmbSessionType.Text = "Tortatra CMS"
			End If
			cmbInterval.Text = FormatIntervalText(objPoll.intInterval)
		End If
	End Sub
	Private Sub cmdSessionType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSessionType.SelectedIndexChanged
		' Option Compare Text makes this comparison case-insensitive.
		blnRadioOnly = (cmbSessionType.Text = "Radio-only")
		LoadSOLRITRAList(blnRadioOnly)
	End Sub
	''' <summary>
	''' Returns an error message, or "" on success.
	''' </summary>
	Private Function LoadHFChannels(intAllowableModes() As Integer) As String
		' Load the list of channels from the channels file
		intNumChannels = 0
		CheckSOLRITRAChannelsFile()

		If Not My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") Then
			Return "Unable to open " & strDataDirectory & "SOLRITRA Channels.dat"
		End If

		Dim strChannels As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
		intNumChannels = 0
		dicHFChannels = New SortedDictionary(Of String, List(Of String))
		Dim objReader As New IO.StringReader(strChannels)
		Do
			Dim strLine As String = objReader.ReadLine()
			' Only the end of the text stops reading; a blank line is rejected below.
			If strLine Is Nothing Then Exit Do

			Dim strTokens() As String = strLine.Split("|"c)
			If strTokens.Length < 6 Then
				EventsLog("*** AddPollingSession rejected entry because there are < 6 tokens: " & strLine, True)
			Else
				' Channels are grouped by base callsign, so different SSIDs share one list.
				' Duplicate frequencies are kept.
				Dim strBaseCallsign As String = GetBaseCallsign(strTokens(0))
				Dim strGridSquare As String = strTokens(1)
				Dim dblFrequency As Double = ConvertStringToDouble(strTokens(2), "Add polling session 2") / 1000
				' A mode field that is not numeric throws here.
				Dim intMode As Integer = CInt(strTokens(3))
				If intAllowableModes.Contains(intMode) Then
					If ValidateGridSquare(strGridSquare) <> "" Then
						EventsLog("*** AddPollingSession rejected entry for " & strBaseCallsign & " because the grid square is invalid: " & strGridSquare, True)
					ElseIf VerifyServiceCode(MapServiceCode(strTokens(5))) Then
						Dim strFrequency As String = dblFrequency.ToString("0.000").PadLeft(9)
						If Not dicHFChannels.ContainsKey(strBaseCallsign) Then dicHFChannels.Add(strBaseCallsign, New List(Of String))
						dicHFChannels(strBaseCallsign).Add(strFrequency)
						intNumChannels += 1
					End If
				End If
			End If
		Loop

		For Each objChannel As KeyValuePair(Of String, List(Of String)) In dicHFChannels
			' Padding to 9 characters makes this string sort numeric. For example, " 7101.500"
			' sorts before "14105.000".
			objChannel.Value.Sort()
		Next
		Return ""
	End Function
	Private Sub LoadSOLRITRAList(blnRadioOnly As Boolean)
		' Load the list of SOLRITRA stations and frequencies
		cmbCallsign.Text = ""
		cmbCallsign.Items.Clear()
		cmbFrequency.Text = ""
		cmbFrequency.Items.Clear()

		' If necessary, load a list of available MPS
		If blnRadioOnly And dicAvailableMPS Is Nothing Then dicAvailableMPS = LoadAvailableMPS(True)

		' "(Auto)" is offered only for Tortatra CMS sessions.
		If Not blnRadioOnly Then cmbCallsign.Items.Add("(Auto)")

		For Each objChannel As KeyValuePair(Of String, List(Of String)) In dicHFChannels
			Dim strBaseCallsign As String = objChannel.Key

			' If radio-only, include only stations where the MPS is available on the network (including SMTP)
			If Not blnRadioOnly OrElse dicAvailableMPS.ContainsKey(strBaseCallsign) Then cmbCallsign.Items.Add(strBaseCallsign)
		Next

		If blnFirstTime Then
			' Cleared before the call, so a nested LoadSOLRITRAList cannot run ShowDefaultEntry again.
			blnFirstTime = False
			ShowDefaultEntry()
		End If
	End Sub
	Private Sub cmbCallsign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallsign.SelectedIndexChanged

		Dim strCallsign As String = cmbCallsign.Text

		cmbFrequency.Text = ""
		cmbFrequency.Items.Clear()

		If strCallsign <> "" Then
			cmbFrequency.Items.Add("(Auto)")
			cmbFrequency.Text = "(Auto)"

			If strCallsign = "(Auto)" Then
				Return
			End If

			Dim objFrequencies As List(Of String) = dicHFChannels(strCallsign)

			For Each strFreq As String In objFrequencies
				cmbFrequency.Items.Add(strFreq)
			Next
		End If
	End Sub
	Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
		DialogResult = System.Windows.Forms.DialogResult.Cancel
		Close()
	End Sub
	Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

		Dim strCallsign As String = cmbCallsign.Text

		If strCallsign = "" Then
			MessageBox.Show("Select an SOLRITRA", "Missing SOLRITRA selection", MessageBoxButtons.OK, MessageBoxIcon.Error)
			cmbCallsign.Focus()
			Return
		End If
		' Trim removes the padding added for display.
		Dim strFrequency As String = (cmbFrequency.Text).Trim

		If strFrequency = "" Then
			MessageBox.Show("Select a frequency", "Missing frequency selection", MessageBoxButtons.OK, MessageBoxIcon.Error)
			cmbFrequency.Focus()
			Return
		End If

		Dim strInterval As String = cmbInterval.Text
		If strInterval = "" Then
			MessageBox.Show("Select an interval", "Missing interval selection", MessageBoxButtons.OK, MessageBoxIcon.Error)
			cmbInterval.Focus()
			Return
		End If

		' Save this entry
		objPoll.blnRadioOnly = (cmbSessionType.Text = "Radio-only")
		objPoll.strCallsign = strCallsign
		If strFrequency = "(Auto)" Then
			objPoll.strFrequency = "(Auto)"
		Else
			' This reverses the division in ShowDefaultEntry. For example, "7101.500" becomes
			' "7101500".
			objPoll.strFrequency = (ConvertStringToDouble(strFrequency, "Add polling session 3") * 1000).ToString
		End If
		objPoll.intInterval = ParseInterval(strInterval)

		DialogResult = System.Windows.Forms.DialogResult.OK
		Close()
	End Sub
End Class

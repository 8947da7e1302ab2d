' A dialog for editing the best-channel selection settings and the auto-connect interval. On load
' it copies shared global settings into the controls and reads two text files into text boxes. On
' Save it first parses every numeric field, so one bad value stops the save before anything is
' written to the INI file. It then writes the INI keys, the interval, the allowed-frequency file
' and the excluded-station file, and flushes. Option Compare Text makes "=" string tests such as
' the "Disabled" check case-insensitive.
Option Compare Text
' THIS IS THE BEST CHANNEL SETUP DIALOG
Imports System.IO

Public Class BestChannelSetup
    Private strFreqFile As String
    Private strExcludedSOLRITRAFile As String
    Private strMode As String
    ''' <summary>
    ''' Set only when the excluded-station file exists but cannot be read, so Save does not
    ''' overwrite that file with an empty list.
    ''' </summary>
    Private blnExcludedReadFailed As Boolean = False

    ''' <summary>
    ''' strModeArg becomes part of the INI key for the auto-connect interval, so each mode keeps its
    ''' own interval.
    ''' </summary>
    Public Sub New(strModeArg As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strMode = strModeArg
    End Sub

    Private Sub BestChannelSetup_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Load the form with the current settings
        cmbMinPactorLevel.Items.Clear()
        cmbMinPactorLevel.Items.Add("P2")
        cmbMinPactorLevel.Items.Add("P3")
        cmbMinPactorLevel.Items.Add("P4")
        ' The level is shown as "P" plus the number, and Save strips the first character to get it
        ' back, so level 3 shows as "P3" and is saved as 3.
        cmbMinPactorLevel.Text = "P" & intBestChanMinPactorLevel.ToString

        cmbMinVaraBW.Text = strBestChanMinVaraBW
        txtMinimumPathQuality.Text = intBestChanMinPathQuality.ToString
        txtSettleTime.Text = intBestChanChannelSettleTime.ToString
        txtFreeSeconds.Text = intBestChanFreeSeconds.ToString
        txtMinAutoSNR.Text = dblMinAutoSNR.ToString("0.0")
        If blnDistanceMiles Then
            ' The distance is always held in kilometers and only converted for display; Save
            ' converts miles back.
            Dim intMiles As Integer = CInt(intBestChanMinDistance * dblKmToMiles)
            txtMinimumDistance.Text = intMiles.ToString
            lblMinDistanceUnits.Text = "miles"
        Else
            txtMinimumDistance.Text = intBestChanMinDistance.ToString
            lblMinDistanceUnits.Text = "kilometers"
        End If
        txtMaxBias.Text = intBestChanMaxBias.ToString
        chkBestChanOnlyMPS.Checked = blnBestChanOnlyMPS

        ' Load the current interval settings
        intAutoConnectInterval = objINIFile.GetInteger(CallsignAndQualifier(), strMode & " Auto-connect Interval", 0)
        ' The interval controls are hidden and disabled when HF auto-connect is not allowed, but
        ' the stored interval is still loaded.
        Dim blnEnable As Boolean = AllowHFAutoConnect()
        cmbTime.Visible = blnEnable
        cmbTime.Enabled = blnEnable
        gbInterval.Visible = blnEnable
        ' The interval is stored in minutes and passed here multiplied by 60.
        cmbTime.Text = FormatIntervalText(intAutoConnectInterval * 60)

        ' Load the allowed frequencies
        strFreqFile = strDataDirectory & "AutoConnectFreq.txt"
        strExcludedSOLRITRAFile = strDataDirectory & "AutoConnectExcludedSOLRITRA.txt"
        ' Both file paths must be set before these loads run, and Save reuses the same paths.
        LoadAllowedFrequencies()
        LoadExcludedSOLRITRA()
    End Sub

    ''' <summary>
    ''' If the file is missing or unreadable, the full 3000-30000 range is shown instead, and Save
    ''' will write whatever is in the box.
    ''' </summary>
    Private Sub LoadAllowedFrequencies()
        If File.Exists(strFreqFile) Then
            Try
                txtAllowedFrequencies.Text = File.ReadAllText(strFreqFile)
            Catch
                txtAllowedFrequencies.Text = "3000-30000"
            End Try
        Else
            txtAllowedFrequencies.Text = "3000-30000"
        End If
    End Sub
    ''' <summary>
    ''' Unlike the frequency list there is no default, so a missing file leaves the box empty.
    ''' </summary>
    Private Sub LoadExcludedSOLRITRA()
        If File.Exists(strExcludedSOLRITRAFile) Then
            Try
                txtExcludedSOLRITRA.Text = File.ReadAllText(strExcludedSOLRITRAFile)
            Catch ex As Exception
                blnExcludedReadFailed = True
                MsgBox("Unable to read the excluded station list: " & ex.Message, MsgBoxStyle.Exclamation, "Excluded stations")
            End Try
        End If
    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        ' Do some validation here so we can make sure only good, safe numbers get saved
        Try
            ' Any failed conversion (empty or non-numeric text) jumps to the Catch, shows the
            ' error and returns with the dialog still open. Globals assigned before the failing
            ' field keep their new values.
            intBestChanMinPactorLevel = CInt(cmbMinPactorLevel.Text.Substring(1))
            strBestChanMinVaraBW = cmbMinVaraBW.Text
            intBestChanMinPathQuality = CInt(txtMinimumPathQuality.Text)
            intBestChanFreeSeconds = CInt(txtFreeSeconds.Text)
            intBestChanChannelSettleTime = CInt(txtSettleTime.Text)
            Dim intDist As Integer = CInt(txtMinimumDistance.Text)
            If blnDistanceMiles Then
                ' Converts miles back to kilometers. For example, 62 miles gives CInt(99.779) =
                ' 100 km.
                intBestChanMinDistance = CInt(intDist * 1.60934)
            Else
                intBestChanMinDistance = intDist
            End If
            intBestChanMaxBias = CInt(txtMaxBias.Text.Trim)
            dblMinAutoSNR = ConvertStringToDouble(txtMinAutoSNR.Text.Trim, "")
            blnBestChanOnlyMPS = chkBestChanOnlyMPS.Checked
        Catch
            MessageBox.Show("Invalid value entered: " & vbCr & Err.Description, "Invalid parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' It validated so save it and leave
        objINIFile.WriteBoolean("Best Channels", "Auto skip busy", blnBestChanAutoSkip)
        objINIFile.WriteBoolean("Best Channels", "Only MPS", blnBestChanOnlyMPS)
        ' The Pactor level is stored under the callsign section, while the other settings go to
        ' the shared "Best Channels" section.
        objINIFile.WriteInteger(CallsignAndQualifier(), "Best Channels Min Pactor Level", intBestChanMinPactorLevel)
        objINIFile.WriteString("Best Channels", "Min Vara BW", strBestChanMinVaraBW)
        objINIFile.WriteInteger("Best Channels", "Minimum path quality 2", intBestChanMinPathQuality)
        objINIFile.WriteInteger("Best Channels", "Minimum distance", intBestChanMinDistance)
        objINIFile.WriteInteger("Best Channels", "Free seconds 2", intBestChanFreeSeconds)
        objINIFile.WriteInteger("Best Channels", "Settle seconds 2", intBestChanChannelSettleTime)
        objINIFile.WriteInteger("Best Channels", "Max propagation bias", intBestChanMaxBias)
        objINIFile.WriteDouble("Best Channels", "Minimum SNR", dblMinAutoSNR)

        ' Save the periodicity
        SaveInterval()

        ' Save the allowed frequencies
        SaveAllowedFrequencies()

        'Save the excluded SOLRITRA
        SaveExcludedSOLRITRA()

        ' Flush comes after all writes, including the interval key written by SaveInterval.
        objINIFile.Flush()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub SaveInterval()
        ' Determine how many minutes are represented by cmbTime
        ' Store the result in intAutoConnectInterval and in the INI file
        Dim intMinutes As Integer = 0
        Dim strItem As String = cmbTime.Text

        If strItem = "Disabled" Then
            intMinutes = 0
        Else
            ' The number before the first space is the count. "2 hours" gives 2 * 60 = 120
            ' minutes, "30 minutes" gives 30, and text with no space leaves 0.
            Dim intIndex As Integer = strItem.IndexOf(" ")
            If intIndex > 0 Then
                intMinutes = Convert.ToInt32(strItem.Substring(0, intIndex))
                If strItem.ToUpper.Contains("HOUR") Then
                    intMinutes *= 60
                End If
            End If
        End If
        ' A nonzero choice is forced to 0 when HF auto-connect is not allowed, so the stored value
        ' stays disabled.
        If intMinutes <> 0 And AllowHFAutoConnect() = False Then
            intMinutes = 0
            MsgBox("You are not authorized to use HF automatic connections.")
        End If

        intAutoConnectInterval = intMinutes
        objINIFile.WriteInteger(CallsignAndQualifier(), strMode & " Auto-connect Interval", intAutoConnectInterval)
    End Sub

    Private Sub SaveAllowedFrequencies()
        ' Spaces are removed, blank lines collapsed and commas turned into dots, so "3500,5-4000"
        ' is checked and saved as "3500.5-4000". If the list is invalid the file is left
        ' unchanged, but the rest of Save still finishes and the dialog closes.
        Dim strFreq As String = TrimBlankLines(txtAllowedFrequencies.Text.Replace(" ", "").Trim)
        strFreq = strFreq.Replace(",", ".")
        Dim strError As String = CheckAllowedFrequencies(strFreq)
        If strError <> "" Then
            MsgBox(strError, MsgBoxStyle.Exclamation, "Invalid allowed frequency range")
            Return
        End If
        Try
            File.WriteAllText(strFreqFile, strFreq)
        Catch ex As Exception
            MsgBox("Unable to save the allowed frequencies: " & ex.Message, MsgBoxStyle.Exclamation, "Allowed frequencies")
        End Try
    End Sub

    ' Check the contents of a string of allowed frequencies to be sure they are all valid ranges
    ' Return a blank string if no error, otherwise return an error message
    Private Function CheckAllowedFrequencies(strFrequencies As String) As String
        ' Each non-blank line must be exactly "low-high" with low below high. "7000-7300" passes,
        ' while "7300-7000" or "7000" stops the scan at the first bad line and returns its
        ' message.
        Dim strReader As New System.IO.StringReader(strFrequencies)
        Dim dblLowFreq, dblHighFreq As Double
        Dim strError As String = ""
        Dim strLine As String
        While True
            strLine = strReader.ReadLine
            If strLine Is Nothing Then Exit While
            strLine = strLine.Trim
            If strLine = "" Then Continue While
            Dim strParts() As String = strLine.Split("-"c)
            If strParts.Count <> 2 Then
                strError = "Invalid allowed frequency range: " & strLine
                Exit While
            Else
                dblLowFreq = ConvertStringToDouble(strParts(0).Trim, "")
                dblHighFreq = ConvertStringToDouble(strParts(1).Trim, "")
                If dblLowFreq >= dblHighFreq Then
                    strError = "Invalid allowed frequency. Low frequency must be less than high freq: " & strLine
                    Exit While
                End If
            End If
        End While
        Return strError
    End Function
    Private Sub SaveExcludedSOLRITRA()
        Dim strRMSlist As String = TrimBlankLines(txtExcludedSOLRITRA.Text.Replace(" ", "").Trim)
        ' Saving is skipped only when the earlier read failed and the box is empty. Otherwise the
        ' file is overwritten, even with an empty list.
        If blnExcludedReadFailed AndAlso strRMSlist = "" Then Return

        Try
            File.WriteAllText(strExcludedSOLRITRAFile, strRMSlist)
        Catch ex As Exception
            MsgBox("Unable to save the excluded station list: " & ex.Message, MsgBoxStyle.Exclamation, "Excluded stations")
        End Try
    End Sub
    Function TrimBlankLines(strInput As String) As String
        ' The loop is needed because one Replace pass leaves two breaks out of three. "a", three
        ' CRLFs, "b" becomes "a", two CRLFs, "b", then "a", CRLF, "b". Only CRLF line ends are
        ' collapsed.
        Do While strInput.Contains(vbCrLf & vbCrLf)
            strInput = strInput.Replace(vbCrLf & vbCrLf, vbCrLf).Trim
        Loop
        Return strInput
    End Function
    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        ' Cancel writes nothing to the INI file or the text files.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnShowCallHistory_Click(sender As Object, e As EventArgs) Handles btnShowCallHistory.Click
        Dim frmShowHistory As New DisplayCallHistory
        ' The history window is modal, so this dialog waits until it is closed.
        frmShowHistory.ShowDialog()
    End Sub
End Class

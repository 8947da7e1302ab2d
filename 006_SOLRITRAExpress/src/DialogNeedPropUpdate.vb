Option Compare Text
Public Class DialogNeedPropUpdate

    ''' <summary>
    ''' The title shows the current SFI value so the user can judge whether updating is worthwhile.
    ''' </summary>
    Private Sub DialogNeedPropUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Need to update propagation estimates.   SFI = " & intSFI.ToString
    End Sub

    ''' <summary>
    ''' All the work runs synchronously on the UI thread, so both buttons are disabled to block a
    ''' second click while it runs.
    ''' </summary>
    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        btnYes.Enabled = False
        btnNo.Enabled = False
        Me.Text = "Updating propagation estimates.   SFI = " & intSFI.ToString

        Me.Cursor = Cursors.WaitCursor

        ' if can download, do so then update; else just update
        If objSELSALORInterop.HaveInternetConnection("Update propagation estimates", False) Then
            ' Online, GetHFChannelRecords downloads the lists and also refreshes the estimates, so
            ' the offline branch does only the refresh.
            GetHFChannelRecords()
        Else
            Dim objPropagation As New Propagation(lblAdvice)
            objPropagation.RefreshPathQuality()
            ResetPathQualityIndices()
        End If

        ' This runs on both paths, and also when GetHFChannelRecords returned early on a failed
        ' download, so clicking Yes always clears the flag.
        blnRecomputeFavoritePaths = True

        ' No longer need to update propagation.
        objINIFile.WriteBoolean(CallsignAndQualifier, "Need HF Indices", False)
        objINIFile.Flush()

        Me.Cursor = Cursors.Default
        ' This tells the code that showed the dialog that the update was accepted.
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        ' Stores the UTC time of the refusal in the shared field before closing with No.
        dttLastPropUpdateDeclined = DateTime.UtcNow
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds pipe-delimited channel lines, cleans them and saves them. It then fetches the MPS
    ''' list and refreshes the propagation estimates.
    ''' </summary>
    Private Sub GetHFChannelRecords()
        lblAdvice.Text = "Downloading channel records from the Tortatra database..."
        lblAdvice.Refresh()
        Dim sb As New Text.StringBuilder
        Dim channels As List(Of TortatraServiceClasses.GatewayChannelReportRecord)
        ' Requests only channels in the HF frequency range, restricted to the HF modes and to the
        ' configured service codes.
        channels = GetChannelsList(TortatraInterop.Enumerations.intFrequencyMinHF, TortatraInterop.Enumerations.intFrequencyMaxHF, strServiceCodes, TortatraInterop.Enumerations.strModesHF)

        ' Nothing means the download failed; exiting here skips the save, the MPS update and the
        ' propagation refresh.
        If channels Is Nothing Then
            MsgBox("Unable to download channel information from Tortatra server.", vbExclamation)
            Exit Sub
        End If

        ' If any malformed record throws, the whole list is abandoned and nothing is saved.
        Try
            ' Each record becomes one line: callsign, grid, frequency, mode, hours and service
            ' code. For example, grid " fn42 " becomes "FN42" and hours "08 - 20" becomes "08-20".
            For Each record As TortatraServiceClasses.GatewayChannelReportRecord In channels
                sb.Append(record.Callsign & "|")
                sb.Append(record.Gridsquare.Trim.ToUpper & "|")
                sb.Append(record.Frequency & "|")
                sb.Append(record.Mode & "|")
                sb.Append(record.Hours.Replace(" ", "") & "|")
                sb.Append(record.ServiceCode & vbCrLf)
            Next
        Catch ex As Exception
            Exceptions("The downloaded SOLRITRA HF channels file is not valid: " & ex.Message, True)
            MessageBox.Show("The downloaded SOLRITRA channels file is not valid: " & ex.Message, "Invalid channels file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try

        Dim strChannels As String = sb.ToString
        ' will hold minimum length channel file contents
        Dim strFinalChannels As String = ""
        Dim intChannelCount As Integer ' number of accepted channels
        Dim intDiscarded As Integer ' number of discarded bad channel records

        ' clean downloaded records
        Dim strErrors As String = CleanChannelsFile(strChannels, strFinalChannels, intChannelCount, intDiscarded)

        ' The code after this call reads strFinalChannels, intChannelCount and intDiscarded as
        ' filled in by it. Non-empty error text means nothing is saved, but the later steps still
        ' run.
        If strErrors <> "" Then
            Exceptions("The downloaded SOLRITRA HF channels file is not valid: " & strErrors, True)
            MessageBox.Show("The downloaded SOLRITRA channels file is not valid: " & strErrors, "Invalid channels file", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else

            If intDiscarded > 0 Then
                EventsLog("Removed " & intDiscarded.ToString & " unusable SOLRITRA HF channel records; retained " & intChannelCount.ToString & ".", True)
            End If

            ' Save file to SOLRITRA Channels.dat
            Try
                ' Passing False overwrites the old file. The name is appended directly, so
                ' strDataDirectory must end with a path separator.
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", strFinalChannels, False)
            Catch
                ' The legacy Err object holds the caught exception's message here.
                MsgBox("Unable to create SOLRITRA Channels.dat: " & Err.Description)
            End Try
        End If

        ' Runs even when the save was skipped or failed.
        ResetCallsignToGridSquare()

        ' Download current MPS list
        lblAdvice.Text = "Downloading information about available MPS."
        lblAdvice.Refresh()
        ' DoEvents lets the label repaint and pending messages run before the blocking download.
        Application.DoEvents()

        UpdateMPSListViaInternet()

        lblAdvice.Text = "New download complete."
        lblAdvice.Refresh()
        Application.DoEvents()
        lblAdvice.Text = "Updating propagation estimates..."
        lblAdvice.Refresh()

        ' Same refresh as the offline path, now working with the newly saved channels.
        Dim objPropagation As New Propagation(lblAdvice)
        objPropagation.RefreshPathQuality()
        ResetPathQualityIndices()
        blnRecomputeFavoritePaths = True

        ' No longer need to update propagation.
        objINIFile.WriteBoolean(CallsignAndQualifier, "Need HF Indices", False)
        objINIFile.Flush()
    End Sub

End Class

' Asks the user whether to refresh propagation estimates and shows intSFI in the title. Yes works
' on the UI thread. When an internet connection is found it downloads HF channel records, rewrites
' the channel file and MPS list, then recomputes path quality. Otherwise it recomputes path
' quality from stored values. Either way it sets blnRecomputeFavoritePaths, clears the "Need HF
' Indices" INI flag and closes with Yes. No records the UTC time and closes with No.
Imports System.Text

Public Class DialogNeedPropUpdate

    Private Sub DialogNeedPropUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = "Need to update propagation estimates.   SFI = " & intSFI.ToString()

    End Sub

    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click

        ' Both buttons stay disabled while the slow work runs, so neither handler can start again.
        btnYes.Enabled = False
        btnNo.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        If objSELSALORInterop.HaveInternetConnection("Update propagation estimates", False) Then

            GetHFChannelRecords()

        Else

            ' Use the old path quality values, which may be from many months ago

            Dim objProp As New Propagation(lblAdvice)
            objProp.RefreshPathQuality()
            ResetPathQualityIndices()

        End If

        blnRecomputeFavoritePaths = True
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
        objINIFile.Flush()

        Me.Cursor = Cursors.Default
        Me.DialogResult = DialogResult.Yes
        Me.Close()

    End Sub

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click

        ' The time of refusal is kept in shared state for other code to read.
        dttLastPropUpdateDeclined = DateTime.UtcNow
        Me.DialogResult = DialogResult.No
        Me.Close()

    End Sub

    Private Sub GetHFChannelRecords()

        lblAdvice.Text = "Downloading channel records from the Tortatra database..."
        lblAdvice.Refresh()

        Dim sb As New StringBuilder

        Dim lst As List(Of TortatraServiceClasses.GatewayChannelReportRecord) = GetChannelsList(TortatraInterop.Enumerations.intFrequencyMinHF, TortatraInterop.Enumerations.intFrequencyMaxHF, strServiceCodes, TortatraInterop.Enumerations.strModesHF)

        ' A failed download returns here before anything is written, so SOLRITRA Channels.dat and the
        ' path quality values are left as they were.
        If lst Is Nothing Then
            MsgBox("Unable to download channel information from Tortatra server.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Each record becomes one line of six pipe-separated fields. For example, hours "00-06,
        ' 12-18" are written as "00-06,12-18".
        For Each rec In lst
            sb.Append(rec.Callsign & "|")
            sb.Append(rec.Gridsquare.Trim.ToUpper & "|")
            sb.Append(rec.Frequency & "|")
            sb.Append(rec.Mode & "|")
            sb.Append(rec.Hours.Replace(" ", "") & "|")
            sb.Append(rec.ServiceCode & vbCrLf)
        Next

        Try
            ' False overwrites the file. A write failure is only reported, and the steps below
            ' still run.
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", sb.ToString, False)
        Catch
            MsgBox("Unable to create SOLRITRA Channels.dat: " & Err.Description)
        End Try

        ' Now rebuild the list of disctinct gateway callsigns &  grid squares
        ResetCallsignToGridSquare()

        lblAdvice.Text = "Downloading information about available MPS."
        lblAdvice.Refresh()
        ' DoEvents lets the label repaint before the blocking download starts.
        Application.DoEvents()
        UpdateMPSListViaInternet()

        lblAdvice.Text = "New download complete."
        lblAdvice.Refresh()
        Application.DoEvents()

        lblAdvice.Text = "Updating propagation estimates..."
        lblAdvice.Refresh()
        Dim objProp As New Propagation(lblAdvice)
        objProp.RefreshPathQuality()
        ResetPathQualityIndices()
        ' When online, btnYes_Click repeats these steps after this method returns.
        blnRecomputeFavoritePaths = True
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
        objINIFile.Flush()

    End Sub

End Class

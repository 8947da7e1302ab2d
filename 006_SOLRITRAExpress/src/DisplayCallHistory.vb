' Reads a pipe-delimited station statistics file and shows one grid row per callsign/frequency,
' with attempt counts, average SNR, last-call dates and a computed bias score. Load restores the
' window geometry and column widths from the INI file, then starts tmrStart. The first tick of
' tmrStart stops the timer, calls LoadChannelStats and builds the rows from the sorted dictionary.
' LoadChannelStats also stores the mean and standard deviation of speed and SNR across all
' stations in form fields. ComputeBias reads those fields, so the load must run before any bias is
' computed. The closing events write the geometry and column widths back to the INI file.
Imports System.IO

'
'   This class displays channel history for auto selection of target stations
'
Public Class DisplayCallHistory
    ''' <summary>
    ''' Column indexes into dgvHistory, which must match the order of the grid's columns.
    ''' </summary>
    Dim cxSOLRITRA As Integer = 0
    Dim cxNumTotal As Integer = 1
    Dim cxNumSuccess As Integer = 2
    Dim cxNumFail As Integer = 3
    Dim cxSNR As Integer = 4
    Dim cxPropBias As Integer = 5
    Dim cxLastCall As Integer = 6
    Dim cxLastSuccess As Integer = 7
    Dim cxLastFail As Integer = 8
    ''' <summary>
    ''' Keyed by the callsign alone, or by callsign plus "_" plus frequency when the frequency is
    ''' positive, so rows appear in key order.
    ''' </summary>
    Dim dicChannelStats As SortedDictionary(Of String, ChannelStats)
    Dim dblSpeedAverage As Double = 0.0
    ''' <summary>
    ''' Both standard deviations start at 1.0 and are overwritten only when at least two samples
    ''' exist, so the division in ComputeBias has a nonzero divisor unless the load sets one to
    ''' zero.
    ''' </summary>
    Dim dblSpeedStdDev As Double = 1.0
    Dim dblSNRaverage As Double = 0.0
    Dim dblSNRStdDev As Double = 1.0
    ''' <summary>
    ''' Number of stations with more than one SNR reading; ComputeBias uses SNR only once this
    ''' reaches 5.
    ''' </summary>
    Dim intNumSNR As Integer = 0

    Private Sub DisplayCallHistory_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        '   Make any setup adjustments
        Me.Top = objINIFile.GetInteger("Call History Form", "Top", 300)
        Me.Left = objINIFile.GetInteger("Call History Form", "Left", 400)
        Me.Width = objINIFile.GetInteger("Call History Form", "Width", 883)
        Me.Height = objINIFile.GetInteger("Call History Form", "Height", 500)
        RestoreColumnWidths(Me.dgvHistory, objINIFile.GetString("Session Form", "Call History column widths", ""))
        dgvHistory.Columns(Me.cxNumTotal).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns(Me.cxNumSuccess).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns(Me.cxNumFail).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns(Me.cxSNR).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns(Me.cxPropBias).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        ' The grid is filled from the timer tick rather than here, so Load finishes before the
        ' file is read.
        Me.tmrStart.Enabled = True
    End Sub

    Private Sub tmrStart_Tick(sender As System.Object, e As System.EventArgs) Handles tmrStart.Tick
        Dim objRow As DataGridViewRow
        Dim strSOLRITRA As String
        Dim objChanStats As ChannelStats
        ' This local shadows the form-level population average and holds only the current
        ' station's average, so the field that ComputeBias reads is left unchanged.
        Dim dblSNRaverage As Double


        ' Disabled first so the table is built only once per start.
        Me.tmrStart.Enabled = False
        LoadChannelStats()

        '   Dump everything into the table
        Me.dgvHistory.Rows.Clear()
        For Each kvp As KeyValuePair(Of String, ChannelStats) In dicChannelStats
            objChanStats = kvp.Value
            objRow = New DataGridViewRow
            objRow.CreateCells(Me.dgvHistory)
            With objRow
                strSOLRITRA = objChanStats.strCallsign
                ' The frequency is divided by 1000 and shown with three decimals, e.g. 7102500 is
                ' shown as "7102.500"; a zero frequency shows the callsign alone.
                If objChanStats.intFrequency <> 0 Then strSOLRITRA = strSOLRITRA & " @ " & Format(objChanStats.intFrequency / 1000, "0.000")
                .Cells(Me.cxSOLRITRA).Value = strSOLRITRA
                .Cells(Me.cxNumTotal).Value = objChanStats.intNumSuccess + objChanStats.intNumFail
                .Cells(Me.cxNumSuccess).Value = objChanStats.intNumSuccess
                .Cells(Me.cxNumFail).Value = objChanStats.intNumFail
                ' Average SNR is shown only with two or more readings; otherwise the cell stays
                ' blank.
                If objChanStats.intSNRcount >= 2 Then
                    dblSNRaverage = objChanStats.dblSNRtotal / objChanStats.intSNRcount
                    .Cells(Me.cxSNR).Value = Format(dblSNRaverage, "0.0")
                End If
                .Cells(Me.cxLastCall).Value = FormatLastDate(objChanStats.dttLastCall)
                .Cells(Me.cxLastSuccess).Value = FormatLastDate(objChanStats.dttLastSuccess)
                .Cells(Me.cxLastFail).Value = FormatLastDate(objChanStats.dttLastFail)
                '   See if we can predict this one
                .Cells(Me.cxPropBias).Value = ComputeBias(objChanStats)
                Me.dgvHistory.Rows.Add(objRow)
            End With
        Next
        Me.dgvHistory.Refresh()
    End Sub

    Private Function FormatLastDate(ByVal dttLast As Date) As String
        '
        '   Displays last call time if it is valid
        '
        FormatLastDate = ""
        ' Date.MinValue is treated as "no time recorded".
        If dttLast = Date.MinValue Then
            '   No valid date
            FormatLastDate = "(never)"
        Else
            '   We have a valid date
            FormatLastDate = Format(dttLast, "yyyy-MM-dd HH:mm")
        End If
    End Function

    Public Sub LoadChannelStats()
        '
        '   This loads all channel statistic data into a list for all callsigns we keep track of.
        '   We use this for call history and prediction
        '
        Dim arrDat() As String
        Dim objChanStats As ChannelStats
        Dim dblLastDays As Double

        dblSpeedAverage = 0.0
        Dim dblSJtotal As Double = 0.0
        Dim intNumSJ As Integer = 0
        dblSNRaverage = 0.0
        Dim dblSNRtotal As Double = 0.0
        intNumSNR = 0

        ' A new dictionary on every call, so entries from an earlier load are dropped.
        dicChannelStats = New SortedDictionary(Of String, ChannelStats)

        Dim strFileName As String = strDataDirectory & "StationStatistics.dat"

        If File.Exists(strFileName) Then
            Dim arrData() As String
            Try
                ' If the read fails, the method exits with an empty dictionary and the averages
                ' reset to zero.
                arrData = File.ReadAllLines(strFileName)
            Catch ex As Exception
                '   there was an error reading the info.  We should not try it again
                Exit Sub
            End Try

            For Each strData As String In arrData
                arrDat = strData.Split(CChar("|"))
                ' Fields are callsign, frequency, successes, fails, three dates and speed; lines
                ' with fewer than 8 fields are skipped, and fields 8 and 9 (SNR count and total)
                ' are optional.
                If arrDat.Count >= 8 Then
                    '   Build a channel and stats entry
                    objChanStats = New ChannelStats
                    objChanStats.strCallsign = arrDat(0)
                    objChanStats.intFrequency = CInt(arrDat(1))
                    objChanStats.intNumSuccess = CInt(arrDat(2))
                    objChanStats.intNumFail = CInt(arrDat(3))
                    objChanStats.dttLastCall = ParseNetworkDate(arrDat(4), #1/1/1990#, "")
                    objChanStats.dttLastSuccess = ParseNetworkDate(arrDat(5), #1/1/1990#, "")
                    objChanStats.dttLastFail = ParseNetworkDate(arrDat(6), #1/1/1990#, "")
                    objChanStats.dblConnectionSpeed = ConvertStringToDouble(arrDat(7), "")
                    If arrDat.Count >= 10 Then
                        '   SNR data exists
                        objChanStats.intSNRcount = CInt(arrDat(8))
                        objChanStats.dblSNRtotal = ConvertStringToDouble(arrDat(9), "")
                    End If
                    Dim strKey As String = objChanStats.strCallsign
                    ' E.g. callsign W1AW at 7102500 gives the key "W1AW_7102500".
                    If objChanStats.intFrequency > 0 Then strKey &= "_" & objChanStats.intFrequency.ToString
                    '   See how old this data is
                    dblLastDays = (DateTime.UtcNow - objChanStats.dttLastCall).TotalDays

                    '   Add it to the list if not already there
                    If Not dicChannelStats.ContainsKey(strKey) Then
                        dicChannelStats.Add(strKey, objChanStats)
                    End If
                    '   See if we have statistics on it
                    If objChanStats.dblConnectionSpeed > 0.0 Then
                        ' The count, sum and sum of squares are collected here so the variance can
                        ' be formed in a single pass.
                        intNumSJ = intNumSJ + 1
                        dblSpeedAverage += objChanStats.dblConnectionSpeed
                        dblSJtotal += objChanStats.dblConnectionSpeed * objChanStats.dblConnectionSpeed
                    End If
                    If objChanStats.intSNRcount > 1 Then
                        intNumSNR += 1
                        Dim dblSNR As Double = objChanStats.dblSNRtotal / objChanStats.intSNRcount
                        dblSNRaverage += dblSNR
                        dblSNRtotal += dblSNR * dblSNR
                    End If

                End If
            Next

            If intNumSJ >= 2 Then
                dblSpeedAverage /= intNumSJ
                ' Variance is the mean of squares minus the square of the mean; speeds 100 and 300
                ' give 50000 − 40000 = 10000, a standard deviation of 100. A non-positive result
                ' keeps the previous value.
                Dim dblSpeedVariance As Double = dblSJtotal / intNumSJ - dblSpeedAverage * dblSpeedAverage
                If dblSpeedVariance > 0.0 Then dblSpeedStdDev = Math.Sqrt(dblSpeedVariance)
            End If
            If intNumSNR >= 2 Then
                dblSNRaverage /= intNumSNR
                ' The same formula, applied over each station's average SNR.
                dblSNRStdDev = Math.Sqrt(dblSNRtotal / intNumSNR - dblSNRaverage * dblSNRaverage)
            End If
        End If

    End Sub

    Private Function ComputeBias(ByVal objChanStats As ChannelStats) As Integer
        '
        '   This computes a bias from prediction and numbers of successful tries
        '
        Dim dblRetVal As Double = 0.0
        Dim dblSuccessRatio As Double

        ' With at least 5 successes and 5 fails a decibel-style ratio is used, e.g. 20 and 5 give
        ' 10·log10(4) ≈ 6.02. Otherwise the plain difference is used, e.g. 3 and 1 give 2.
        If objChanStats.intNumSuccess >= 5 And objChanStats.intNumFail >= 5 Then
            '   Base propagation on a ratio of successes to fails
            dblSuccessRatio = 10 * Math.Log10(objChanStats.intNumSuccess / objChanStats.intNumFail)
        Else
            '   Base propagation on an arithmetic difference.  Set every successful attempt higher
            dblSuccessRatio = CDbl(objChanStats.intNumSuccess - objChanStats.intNumFail)
        End If
        dblRetVal += LimitAdjustment(dblSuccessRatio)

        Dim dblSpeedBias As Double
        ' SNR is used when the station has more than 2 readings and at least 5 stations have SNR
        ' data; each dB above the population average adds 0.6, e.g. 8 dB against an average of 5
        ' gives 1.8.
        If objChanStats.intSNRcount > 2 And Me.intNumSNR >= 5 Then
            '   We use SNR for selection
            Dim dblSNR As Double = objChanStats.dblSNRtotal / objChanStats.intSNRcount
            dblSpeedBias = 0.6 * (dblSNR - Me.dblSNRaverage)
            '   if under minimum, presumably the ARDOP level, then penalize it
            If dblSNR < dblMinAutoSNR Then dblSpeedBias = dblSpeedBias - 2.0
            dblRetVal += LimitAdjustment(dblSpeedBias)
        Else
            '   Otherwise use the connection speed if known
            If objChanStats.dblConnectionSpeed > 0 And Me.dblSpeedAverage > 0.0 Then
                Dim dblSpeedOffset As Double = objChanStats.dblConnectionSpeed - Me.dblSpeedAverage
                ' The speed offset is scaled into standard deviations at 0.3 each, e.g. 300
                ' against a mean of 200 and a deviation of 100 gives 0.3.
                dblSpeedBias = 0.3 * (dblSpeedOffset / Me.dblSpeedStdDev)
                dblRetVal += LimitAdjustment(dblSpeedBias)
            End If
        End If

        '   Tail off by age
        Dim dblAge As Double = (Date.Now - objChanStats.dttLastCall).TotalDays
        ' Linear decay: a call made today keeps its full score, and an age at or beyond
        ' dblBestChannelExpireDays gives zero, e.g. 15 days against 30 halves it.
        Dim dblAgeFactor As Double = 1.0 - dblAge / dblBestChannelExpireDays
        If dblAgeFactor < 0.0 Then dblAgeFactor = 0.0
        dblRetVal = dblRetVal * dblAgeFactor

        '   Limit and return
        dblRetVal = LimitAdjustment(dblRetVal)

        ' CInt rounds to the nearest integer, with halves going to the even value, so 2.5 becomes
        ' 2.
        Return CInt(dblRetVal)
    End Function

    ''' <summary>
    ''' Clips a value to ±dblLimit, where a missing or non-positive limit means intBestChanMaxBias;
    ''' each component is clipped and then the total is clipped again.
    ''' </summary>
    Private Function LimitAdjustment(ByVal dblAdjust As Double, Optional ByVal dblLimit As Double = 0.0) As Double
        '
        '   Limits the bias to the maximum allowed
        '
        If dblLimit <= 0.0 Then dblLimit = intBestChanMaxBias
        If dblAdjust > dblLimit Then
            Return dblLimit
        ElseIf dblAdjust < -dblLimit Then
            Return -dblLimit
        Else
            Return dblAdjust
        End If
    End Function

    ''' <summary>
    ''' Geometry is saved only in the Normal window state, so minimized or maximized bounds are not
    ''' kept.
    ''' </summary>
    Private Sub DisplayCallHistory_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Dim intWidth As Integer = Me.dgvHistory.Columns(cxSOLRITRA).Width
        '   Save screen info if not minimized
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Call History Form", "Top", Me.Top)
            objINIFile.WriteInteger("Call History Form", "Left", Me.Left)
            objINIFile.WriteInteger("Call History Form", "Width", Me.Width)
            objINIFile.WriteInteger("Call History Form", "Height", Me.Height)
        End If
    End Sub

    Private Sub DisplayCallHistory_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Column widths go under "Session Form", the same key that Load reads them from.
        objINIFile.WriteString("Session Form", "Call History column widths", SaveColumnWidths(Me.dgvHistory))
    End Sub
End Class

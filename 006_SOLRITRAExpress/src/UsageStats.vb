' Keeps a rolling twelve-month table of connection and message counts per channel and saves it as
' one delimited string in the INI file, under the callsign's section. It also posts that table to
' a remote usage service from time to time. The constructor sets each month row to the year it
' belongs to. ReadStatistics, called directly or on a background thread through
' StartReadStatistics, merges in the stored record, and every Count method goes through IncCount
' to add one to a cell. IncCount, ReadStatistics and ReportStatistics share the dirty and
' need-report flags and the last-report time, and objUsageLock guards the table. WriteStats saves
' only when the table is dirty, and ReportStatistics posts at most once per reporting interval.
Option Compare Text

Imports System.Threading

Public Class UsageStats

    ''' <summary>
    ''' Column indices into aryStats: column 0 holds the year a month row belongs to, and columns 1
    ''' to 13 hold the counters in the order they are written to the usage record.
    ''' </summary>
    Public intUsixYear As Integer = 0
    Public intUsixConnectionTotal As Integer = 1
    Public intUsixConnectionCMS As Integer = 2
    Public intUsixConnectionRadio As Integer = 3
    Public intUsixConnectionP2P As Integer = 4
    Public intUsixConnectionMESH As Integer = 5
    Public intUsixIncomingCMS As Integer = 6
    Public intUsixIncomingRadio As Integer = 7
    Public intUsixIncomingP2P As Integer = 8
    Public intUsixIncomingMESH As Integer = 9
    Public intUsixOutgoingCMS As Integer = 10
    Public intUsixOutgoingRadio As Integer = 11
    Public intUsixOutgoingP2P As Integer = 12
    Public intUsixOutgoingMESH As Integer = 13
    ''' <summary>
    ''' Every counter loop runs from 1 to this value, so adding a counter means raising it, which
    ''' also changes the record layout.
    ''' </summary>
    Private intUsixHighestColumnIndex As Integer = 13

    ''' <summary>
    ''' The row is the month minus one (0 for January), giving 12 rows of 14 columns.
    ''' </summary>
    Public aryStats(11, intUsixHighestColumnIndex) As Integer

    ''' <summary>
    ''' Minimum number of hours between posted reports.
    ''' </summary>
    Private intReportingInterval As Integer = 12

    ''' <summary>
    ''' Set when the table differs from what is saved in the INI file; only WriteStats clears it.
    ''' </summary>
    Private blnDirty As Boolean = False

    Private blnNeedReport As Boolean = False
    Private dttLastReport As Date = Date.UtcNow

    Private objUsageLock As New Object

    Public Sub New()
        ' Initialize the stats

        Dim intThisYear As Integer
        Dim intMonth As Integer

        intThisYear = Date.UtcNow.Year
        intMonth = Date.UtcNow.Month - 1

        For i As Integer = 0 To 11
            For j As Integer = 1 To intUsixHighestColumnIndex
                aryStats(i, j) = 0
            Next

            ' Months up to the current one belong to this year and later months to last year; in
            ' March (intMonth 2), rows 0 to 2 get this year and rows 3 to 11 the year before,
            ' forming a rolling window.
            If Not (i > intMonth) Then
                aryStats(i, intUsixYear) = intThisYear
            Else
                aryStats(i, intUsixYear) = intThisYear - 1
            End If
        Next
    End Sub

    Public Sub StartReadStatistics(strService As String)
        Dim objThread As System.Threading.Thread

        objThread = New System.Threading.Thread(AddressOf ReadStatisticsThread)
        objThread.Start(strService)
    End Sub

    ''' <summary>
    ''' Thread.Start passes its argument as Object, so it is cast back to a string here.
    ''' </summary>
    Private Sub ReadStatisticsThread(objService As Object)
        ReadStatistics(CStr(objService))
    End Sub


    Public Sub ReadStatistics(strService As String)

        ' Unsaved counts in memory take precedence, so a read after counting has started is
        ' skipped rather than overwriting them.
        If (blnDirty) Then Exit Sub
        If CallsignAndQualifier() = "" Then Exit Sub

        ' The 1990 default makes a missing timestamp look long overdue, so the first report is
        ' attempted promptly.
        dttLastReport = objINIFile.GetDateTime(CallsignAndQualifier(), "Last usage report", #1/1/1990#)

        Dim strUsageRecord As String = objINIFile.GetString(CallsignAndQualifier(), "Message Counts", "")
        If (strUsageRecord = "") Then
            ' We don't have a record for this quarter.
            blnNeedReport = True
            ' Nothing is saved here; the dirty flag makes the next WriteStats store the fresh
            ' table.
            blnDirty = True
            Return
        End If

        SyncLock objUsageLock
            Dim aryStrings As String()
            ' The expected record is twelve ';'-separated month entries, each written as
            ' year:count|count|... with 13 counters.
            aryStrings = strUsageRecord.Split(";"c)
            If (aryStrings.Count <> 12) Then
                Exceptions("[ReadStatistics] Bad registry entry.  Count = " & aryStrings.Count & " " & strUsageRecord, True)
                blnDirty = True
                ' A malformed record is overwritten with the table in memory; SyncLock is
                ' reentrant on the same thread, so WriteStats can take the lock again.
                WriteStats()
                Return
            End If

            Dim intThisYear As Integer
            Dim intMonth As Integer

            intThisYear = Date.UtcNow.Year
            intMonth = Date.UtcNow.Month

            For i As Integer = 0 To 11
                Dim aryMonthStrings As String()
                aryMonthStrings = aryStrings(i).Split(":"c)

                If (aryMonthStrings.Count <> 2) Then
                    Exceptions("[ReadStatistics] Bad entries for month. " & strUsageRecord, True)
                    blnDirty = True
                    WriteStats()
                    Return
                End If

                ' A stored year that differs from the row's expected year means that month's
                ' counts are stale, so the row is cleared and a report is flagged; a non-numeric
                ' year makes Convert.ToInt32 throw out of this method.
                If (Convert.ToInt32(aryMonthStrings(0)) <> aryStats(i, intUsixYear)) Then
                    For j As Integer = 1 To intUsixHighestColumnIndex
                        aryStats(i, j) = 0
                    Next
                    ' Unlike in the other methods, intMonth is 1-based here, so i + 1 matches the
                    ' current month's row.
                    If (i + 1 = intMonth) Then
                        aryStats(i, intUsixYear) = intThisYear
                    End If
                    blnNeedReport = True
                    blnDirty = True
                Else
                    ' Otherwise copy in the month's data
                    Dim aryFields As String()
                    aryFields = aryMonthStrings(1).Split("|"c)

                    For j As Integer = 1 To intUsixHighestColumnIndex
                        ' A month with fewer than 13 counters is padded with zeros and later
                        ' rewritten in full.
                        If (j - 1 < aryFields.Count) Then
                            aryStats(i, j) = Convert.ToInt32(aryFields(j - 1))
                        Else
                            aryStats(i, j) = 0
                            blnDirty = True
                            blnNeedReport = True
                        End If
                    Next
                End If
            Next
        End SyncLock

        If (blnDirty) Then WriteStats()

        ReportStatistics()
    End Sub

    Public Sub WriteStats()
        Dim strUsageRecord As String

        If CallsignAndQualifier() = "" Then Exit Sub

        SyncLock objUsageLock
            If (blnDirty) Then
                strUsageRecord = MakeUsageRecord(False)
                objINIFile.WriteString(CallsignAndQualifier(), "Message Counts", strUsageRecord)
                blnDirty = False
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' intMonth is the 0-based row and intIndex a column; values out of range throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function GetValue(intMonth As Integer, intIndex As Integer) As Integer
        Return aryStats(intMonth, intIndex)
    End Function

    Public Function ReportStatistics(Optional blnForceReport As Boolean = False) As Boolean


        Dim dblHoursSinceReporting As Double
        dblHoursSinceReporting = (Date.UtcNow - dttLastReport).TotalHours

        ' After 18 hours a report is due even if no count changed, so an idle station still
        ' reports; for example, 20 hours sets the flag and also passes the 12-hour check below.
        If (dblHoursSinceReporting >= 18) Then
            blnNeedReport = True
        End If

        ' With 13 hours elapsed and no new counts, this returns True without posting; True means
        ' nothing failed, not that a report was sent.
        If (Not blnNeedReport) Or (dblHoursSinceReporting < intReportingInterval) Then
            ' Don't report until the reporting interval has elapsed
            ReportStatistics = True
            Exit Function
        End If

        If ((Not FastInternetCheck("Report usage statistics", True)) Or (strMyCallsign = "") Or (strMyPassword = "")) Then
            ' False means a report was due but could not be posted, because the internet check
            ' failed or the callsign or password is empty.
            ReportStatistics = False
            Exit Function
        End If

        ReportStatistics = True

        SyncLock objUsageLock
            ' Another thread may have posted while this one waited for the lock.
            If (Not blnNeedReport) Or ((Date.UtcNow - dttLastReport).TotalHours < intReportingInterval) Then
                ' The return value was already set to True, so this early exit still returns True.
                Exit Function
            End If

            ' Convert the statistics to a usage record
            ' Post the usage record
            Dim strUsageRecord As String
            ' Service codes are added only to the posted copy, never to the record saved in the
            ' INI file.
            strUsageRecord = MakeUsageRecord(True)

            objSELSALORInterop.PostUsageRecord(strMyCallsign, strMyPassword, "ExpressUsage", strUsageRecord)

            blnNeedReport = False
            ' The report time is saved and flushed at once, so a restart does not post again
            ' within the interval.
            dttLastReport = Date.UtcNow
            objINIFile.WriteDateTime(CallsignAndQualifier(), "Last usage report", dttLastReport)
            objINIFile.Flush()
        End SyncLock

    End Function

    Public Function MakeUsageRecord(blnAddServiceCodes As Boolean) As String
        ' Each row becomes year:c1|...|c13 and the rows are joined by ';'; a row with year Y, 5
        ' total connections and 2 CMS connections starts Y:5|2|.
        Dim sw As New System.IO.StringWriter

        For i = 0 To 11
            If (i > 0) Then sw.Write(";")
            sw.Write(aryStats(i, intUsixYear) & ":")
            For j As Integer = 1 To intUsixHighestColumnIndex
                If (j > 1) Then sw.Write("|")
                sw.Write(aryStats(i, j).ToString)
            Next
        Next

        If (blnAddServiceCodes) Then
            ' Append "@ServiceCodes" to the usage record.
            sw.Write("@")

            Dim blnFirst As Boolean = True
            ' Service codes are split on spaces, trimmed, upper-cased and joined with ';'; two
            ' spaces in a row produce an empty entry.
            Dim strArray As String() = strServiceCodes.Split(" "c)

            For Each strService In strArray
                If (Not blnFirst) Then sw.Write(";")
                sw.Write(strService.Trim.ToUpper)
                blnFirst = False
            Next
        End If

        MakeUsageRecord = sw.ToString
    End Function

    Public Sub CountConnection()
        ' Each Count method adds one to its own column of the current month through IncCount.
        IncCount(intUsixConnectionTotal)
    End Sub
    Public Sub CountConnectionCMS()
        IncCount(intUsixConnectionCMS)
    End Sub
    Public Sub CountConnectionRadio()
        IncCount(intUsixConnectionRadio)
    End Sub
    Public Sub CountConnectionP2P()
        IncCount(intUsixConnectionP2P)
    End Sub
    Public Sub CountConnectionMESH()
        IncCount(intUsixConnectionMESH)
    End Sub
    Public Sub CountIncomingCMS()
        IncCount(intUsixIncomingCMS)
    End Sub
    Public Sub CountIncomingMESH()
        IncCount(intUsixIncomingMESH)
    End Sub
    Public Sub CountIncomingP2P()
        IncCount(intUsixIncomingP2P)
    End Sub
    Public Sub CountIncomingRadio()
        IncCount(intUsixIncomingRadio)
    End Sub
    Public Sub CountOutgoingCMS()
        IncCount(intUsixOutgoingCMS)
    End Sub
    Public Sub CountOutgoingRadio()
        IncCount(intUsixOutgoingRadio)
    End Sub
    Public Sub CountOutgoingP2P()
        IncCount(intUsixOutgoingP2P)
    End Sub
    Public Sub CountOutgoingMESH()
        IncCount(intUsixOutgoingMESH)
    End Sub

    Public Sub IncCount(intIndex As Integer)
        SyncLock objUsageLock

            Dim intThisYear As Integer
            Dim intMonth As Integer

            intThisYear = Date.UtcNow.Year
            intMonth = Date.UtcNow.Month - 1

            ' A row still holding last year's year is the same month a year ago, so the whole row,
            ' year column included, is cleared and restamped before counting.
            If intThisYear <> aryStats(intMonth, intUsixYear) Then
                For i As Integer = 0 To intUsixHighestColumnIndex
                    aryStats(intMonth, i) = 0
                Next
                aryStats(intMonth, intUsixYear) = intThisYear
            End If

            aryStats(intMonth, intIndex) += 1

            ' Make sure we mark the stats as dirty and needing reporting.

            blnDirty = True
            blnNeedReport = True

        End SyncLock

        ' Outside the lock, a report is tried once the interval has passed, and ReportStatistics
        ' repeats its own checks under the lock.
        If ((Date.UtcNow - dttLastReport).TotalHours >= intReportingInterval) Then
            ReportStatistics()

        End If

    End Sub

End Class

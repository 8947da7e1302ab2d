Option Compare Text
Imports System.Threading
''' <summary>
''' Loads every usable channel, gives each a sort score, and hands them out best first. The score is
''' the path quality for the current hour plus a bounded bias from past results, SNR, speed,
''' favourites, registered MPS and signal width. LoadChannelStats must run before LoadChannels,
''' because LoadChannels reads the statistics dictionary and the averages to compute each channel's
''' bias. The Note methods update those statistics, but a channel's SortOrder changes only when
''' LoadChannels runs again.
''' </summary>
Public Class BestChannel
    ''' <summary>
    ''' Count of entries in aryHFChannels. All the selection loops stop here instead of at the array
    ''' bound.
    ''' </summary>
    Private intNumChannels As Integer = 0
    ''' <summary>
    ''' Cursor kept between calls to NextBestChannel. LoadChannelsThread resets it to 0.
    ''' </summary>
    Private intBestIndex As Integer = 0
    ''' <summary>
    ''' Keyed by grid square, "." and frequency. Each value holds 24 entries, one per hour, and
    ''' NearestHour picks the entry to use. For a key that appears more than once in the file, the
    ''' first occurrence wins.
    ''' </summary>
    Private dicPathQuality As New Dictionary(Of String, PathQualityEntry())
    ''' <summary>
    ''' Channels sorted by CompareChannel. Each channel's ChannelIndex equals its position in this
    ''' array.
    ''' </summary>
    Private aryHFChannels() As Globals.HFChannel
    Private dicAvailableMPS As SortedDictionary(Of String, Globals.MPSinfo)
    Private dicMyMPS As Dictionary(Of String, String) 'The list of radio only MPS specified by the operator
    ''' <summary>
    ''' Keyed by callsign alone when the frequency is 0, otherwise by callsign, "_" and frequency.
    ''' LoadChannelStatsThread and FindChannelStats build the key the same way, so they must stay in
    ''' step.
    ''' </summary>
    Private dicChannelStats As New Dictionary(Of String, Globals.ChannelStats)
    ''' <summary>
    ''' Allowed ranges in the same units as HFChannel.Frequency. Each kHz value from
    ''' AutoConnectFreq.txt is multiplied by 1000. An empty list lets every frequency through
    ''' IsViableChannel.
    ''' </summary>
    Private lstAllowedFreq As New List(Of FreqRange)
    Private strStationStatsFile As String = ""
    ''' <summary>
    ''' Set when the statistics differ from what is on disk: a new note, or a duplicate or
    ''' unreadable record found during load. SaveChannelStats writes only when this is set.
    ''' </summary>
    Private blnNeedFlush As Boolean = False
    ''' <summary>
    ''' Tells callers, through NewStats, that a connection outcome was noted since the last channel
    ''' load. LoadChannelsThread clears it because the SortOrder values then include the stats.
    ''' </summary>
    Private blnNewStats As Boolean = False
    ''' <summary>
    ''' Guards the channel build, the stats load and save, and the adds to dicChannelStats.
    ''' </summary>
    Private objChannelLock As New Object
    Public Class PathQualityEntry ' Class used to return path quality values
        Public intQuality As Integer
        Public intReliability As Integer
    End Class
    ''' <summary>
    ''' The three running flags are polled by the public wrappers, which pump messages until the
    ''' matching worker thread clears its flag.
    ''' </summary>
    Private blnSaveRunning As Boolean = False
    Private blnStatsLoadRunning As Boolean = False
    Private blnChannelLoadRunning As Boolean = False
    Private intAllowableModes() As Integer
    Private blnRadioOnly As Boolean
    Private strLoadError As String = ""
    ''' <summary>
    ''' Population mean and standard deviation of stored connection speeds and per-channel average
    ''' SNR. LoadChannelStatsThread fills them in. The stddev values start at 1.0, so the speed
    ''' division in ChannelQualityAdjustment has a non-zero divisor before any stats are loaded.
    ''' </summary>
    Private dblSpeedAverage As Double = 0.0
    Private dblSpeedStdDev As Double = 1.0
    Private dblSNRaverage As Double = 0.0
    Private dblSNRStdDev As Double = 1.0
    ''' <summary>
    ''' Number of stats records with more than one SNR sample. ChannelQualityAdjustment uses SNR
    ''' only once this reaches 5.
    ''' </summary>
    Private intNumSNR As Integer = 0
    Class FreqRange
        Public dblLow As Double
        Public dblHigh As Double
    End Class
    ''' <summary>
    ''' Failure count per callsign. BestAutoConnectChannel skips a callsign once its count exceeds
    ''' 1, so one failure is tolerated and a second excludes it. Callsigns from
    ''' AutoConnectExcludedSOLRITRA.txt start at 99, so they are always excluded.
    ''' </summary>
    Private dicFailedCalls As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Frequencies noted busy. BestAutoConnectChannel rejects any channel within 500 of one of
    ''' these. The list is never cleared in this class.
    ''' </summary>
    Private lstBusyFreq As New List(Of Integer)
    Private lstFavoriteChannels As New List(Of FavoriteChannel)
    ''' <summary>
    ''' Column positions in a pipe-split SOLRITRA Channels.dat record.
    ''' </summary>
    Private intColCallsign As Integer = 0
    Private intColGridSquare As Integer = 1
    Private intColFrequency As Integer = 2
    Private intColMode As Integer = 3
    Private intColHours As Integer = 4
    Private intColServiceCode As Integer = 5
    Private intColQuality As Integer = 6

    ''' <summary>
    ''' Lets callers see whether outcomes were recorded since the last LoadChannels, so they know
    ''' the current ranking does not yet reflect them.
    ''' </summary>
    Public Function NewStats() As Boolean
        NewStats = blnNewStats
    End Function

    ''' <summary>
    ''' Runs LoadChannelsThread on a background thread. It blocks the caller, calling DoEvents every
    ''' 50 ms so the UI keeps painting, until the thread clears blnChannelLoadRunning. An empty
    ''' return means success. A missing path index file also returns empty, with no channels loaded.
    ''' </summary>
    Public Function LoadChannels(intAllowableModesArg() As Integer, blnRadioOnlyArg As Boolean, Optional aryFavoriteChannels() As String = Nothing) As String
        'Returns a non-empty error string if there is a problem
        lstFavoriteChannels = SetupFavoriteSOLRITRA(aryFavoriteChannels)
        intAllowableModes = intAllowableModesArg
        blnRadioOnly = blnRadioOnlyArg
        strLoadError = ""
        blnChannelLoadRunning = True
        Dim tChannelLoad As New Thread(AddressOf LoadChannelsThread)
        tChannelLoad.IsBackground = True
        tChannelLoad.Priority = ThreadPriority.BelowNormal
        tChannelLoad.Start()
        While blnChannelLoadRunning
            Thread.Sleep(50)
            Application.DoEvents()
        End While
        Return strLoadError
    End Function

    ''' <summary>
    ''' Each entry in aryFavoriteChannels that ParseFavorite cannot read is dropped without error. A
    ''' Nothing array gives an empty list.
    ''' </summary>
    Private Function SetupFavoriteSOLRITRA(aryFavoriteChannels() As String) As List(Of FavoriteChannel)
        lstFavoriteChannels = New List(Of FavoriteChannel)
        If aryFavoriteChannels Is Nothing Then Return lstFavoriteChannels
        For Each strFavorite As String In aryFavoriteChannels
            Dim objFav As FavoriteChannel = ParseFavorite(strFavorite)
            If objFav IsNot Nothing Then
                lstFavoriteChannels.Add(objFav)
            End If
        Next
        Return lstFavoriteChannels
   End Function

    Private Function ParseFavorite(strFavorite As String) As FavoriteChannel
        Dim aryPieces() As String = strFavorite.Split("@")
        If aryPieces.Count < 2 Then Return Nothing
        Dim strCallsign As String = aryPieces(0).Trim.ToUpper
        Dim aryFreqPieces() As String = aryPieces(1).Trim.Split(" ")
        If aryFreqPieces.Count < 2 Then Return Nothing
        Dim intFreq As Integer = 0
        Try
            intFreq = ConvertStringToDouble(aryFreqPieces(0).Trim, "") * 1000
        Catch ex As Exception
        End Try
        If intFreq = 0 Then Return Nothing

        Dim objFav As New FavoriteChannel
        objFav.strCallsign = strCallsign
        objFav.intFrequency = intFreq
        Return objFav
    End Function

    ''' <summary>
    ''' Builds aryHFChannels from the frequency limits, the exclusion list, the MPS lists, the path
    ''' quality file and the channel file, in that order. Several early exits set
    ''' blnChannelLoadRunning to False themselves, because the caller keeps waiting until it is
    ''' cleared.
    ''' </summary>
    Public Sub LoadChannelsThread()
        intNumChannels = 0
        intBestIndex = 0
        'Field layout for SOLRITRA Channels.dat
        '1	Callsign
        '2	GridSquare
        '3	HF Base Freq
        '4	Mode
        '5	Hours
        '6	Service Code
        '7	Last Update Date/Time
        If blnNeedFlush Then
            ' Writes pending statistics first, so the stats file matches memory before the ranking
            ' is rebuilt.
            SaveChannelStats()
        End If
        SyncLock objChannelLock
            Dim strFreqSpec() As String
            Try
                ' Each line has the form "low-high" in kHz. Lines without exactly one "-" are
                ' ignored.
                strFreqSpec = System.IO.File.ReadAllLines(strDataDirectory & "AutoConnectFreq.txt")
            Catch ex As Exception
                'This is to handle the case where no AutoConnectFreq.txt file exists
                strFreqSpec = New String() {"3000-30000"}
            End Try
            lstAllowedFreq.Clear()
            Try
                If strFreqSpec IsNot Nothing AndAlso strFreqSpec.Count > 0 Then
                    For Each strLine As String In strFreqSpec
                        If strLine.Trim <> "" Then
                            Dim aryTok() As String = strLine.Split("-")
                            If aryTok.Count = 2 Then
                                Dim objLimit As New FreqRange
                                objLimit.dblLow = ConvertStringToDouble(aryTok(0), "") * 1000
                                objLimit.dblHigh = ConvertStringToDouble(aryTok(1), "") * 1000
                                lstAllowedFreq.Add(objLimit)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                Exceptions("BestChannel.LoadChannelsThread load frequency restrictions: " & Err.Description, True)
                strLoadError = "BestChannel.LoadChannelsThread load frequency restrictions: " & Err.Description
            End Try

            Try
                ' A missing or unreadable exclusion file is silently ignored.
                Dim strBadCalls() As String = System.IO.File.ReadAllLines(strDataDirectory & "AutoConnectExcludedSOLRITRA.txt")
                If strBadCalls IsNot Nothing AndAlso strBadCalls.Count > 0 Then
                    For Each strCall As String In strBadCalls
                        If strCall.Trim <> "" Then
                            If Not dicFailedCalls.ContainsKey(strCall) Then
                                dicFailedCalls.Add(strCall, 99)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
            ' Radio-only mode needs at least one known radio-only MPS. When blnBestChanOnlyMPS is
            ' set, it also needs at least one MPS registered for this station. Otherwise the load
            ' stops with an error message.
            If blnRadioOnly Then
                Try
                    ' The available MPS list is read only on the first load and is reused after
                    ' that.
                    If dicAvailableMPS Is Nothing Then
                        dicAvailableMPS = LoadAvailableMPS(True)
                        If dicAvailableMPS.Count = 0 Then
                            strLoadError = "There are no known radio-only SOLRITRA.  You need to update the list of available MPS on the Files/Hybrid Network Parameters screen."
                            blnChannelLoadRunning = False
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    Exceptions("BestChannel.LoadChannelsThread load list of hybrid SOLRITRA: " & Err.Description, True)
                    strLoadError = "BestChannel.LoadChannelsThread load list of hybrid SOLRITRA: " & Err.Description
                End Try
                If dicMyMPS Is Nothing Then
                    Try
                        dicMyMPS = New Dictionary(Of String, String)
                        Dim objSections() As String = {"MPS1", "MPS2", "MPS3"}
                        For intMPS As Integer = 0 To 2
                            ' Up to three registered MPS are read from sections MPS1 to MPS3 under
                            ' the station's base callsign. Empty values are skipped.
                            Dim strMPS As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), objSections(intMPS), "")
                            If strMPS <> "" Then
                                dicMyMPS.Add(strMPS, strMPS)
                            End If
                        Next
                    Catch ex As Exception
                        Exceptions("BestChannel.LoadChannelsThread Set up dictionary of MPS: " & Err.Description, True)
                        strLoadError = "Set up dictionary of MPS: " & Err.Description
                    End Try
                End If
                If blnBestChanOnlyMPS And dicMyMPS.Count = 0 Then
                    strLoadError = "You do not have any registered MPS.  You need to register MPS on the Files/Hybrid Network Parameters screen."
                    blnChannelLoadRunning = False
                    Exit Sub
                End If
            End If

            ' Without the path index file, every channel would score 0, so the load ends with no
            ' channels and no error text.
            If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") = False Then
                blnChannelLoadRunning = False
                Return
            End If

            'Read SOLRITRA Path Indices.dat

            Dim strPathValues As String
            Try
                strPathValues = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")
                dicPathQuality.Clear()
                Dim objStringReader As New IO.StringReader(strPathValues)
                While True
                    Dim strRecord As String = objStringReader.ReadLine
                    ' In VB, comparing a string with Nothing using = also matches an empty string.
                    ' A blank line therefore ends the read just as end of text does.
                    If strRecord = Nothing Then Exit While
                    ' Each record is a key, a tab, then 24 pipe-separated hour values. Records
                    ' with fewer fields or a different number of hours are skipped.
                    Dim aryFields() As String = strRecord.Split(vbTab)
                    If aryFields.Length < 2 Then Continue While
                    If dicPathQuality.ContainsKey(aryFields(0)) Then Continue While
                    Dim aryPathValues() As String = aryFields(1).Split("|")
                    If aryPathValues.Length <> 24 Then Continue While
                    Dim aryPQE(23) As PathQualityEntry
                    Dim blnSuccess As Boolean = True
                    For I As Integer = 0 To 23
                        Dim intPathQuality As Integer
                        Dim intPathReliability As Integer
                        ' One unreadable hour value discards the whole record, so every stored
                        ' entry has all 24 hours filled.
                        If TryParsePathQualityValues(aryPathValues(I), intPathQuality, intPathReliability) = False Then
                            Exceptions("Invalid path quality values for " & aryFields(0) & ": " & aryPathValues(I), True)
                            blnSuccess = False
                            Exit For
                        End If
                        Dim objPQE As New PathQualityEntry()
                        objPQE.intQuality = intPathQuality
                        objPQE.intReliability = intPathReliability
                        aryPQE(I) = objPQE
                    Next

                    If blnSuccess Then
                        dicPathQuality.Add(aryFields(0), aryPQE)
                    End If
                End While
            Catch ex As Exception
                strLoadError = "Exception loading SOLRITRA path quality: " & Err.Description
            End Try

            CheckSOLRITRAChannelsFile()
            If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") = False Then
                strLoadError = "Unable to open " & strDataDirectory & "SOLRITRA Channels.dat"
                blnChannelLoadRunning = False
                Return
            End If
            Dim strChannels As String = ""
            Try
                strChannels = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
            Catch ex As Exception
                strLoadError = "Exception loading SOLRITRA Channels.dat file: " & Err.Description
            End Try

            Dim lstHFChannels As New List(Of Globals.HFChannel)
            intNumChannels = 0
            ' If reading the file threw, strChannels is still empty. The reader then has no
            ' lines, and the load ends with zero channels.
            Dim objStringReader2 As New IO.StringReader(strChannels)
            While True
                Try
                    Dim strLine As String = objStringReader2.ReadLine
                    If strLine Is Nothing Then Exit While
                    If strLine = "" Then Continue While
                    Dim aryFields() As String = strLine.Split("|")
                    Dim intFrequency As Integer
                    Dim intMode As Integer
                    ' TryParseSOLRITRAChannelRecord also yields the frequency and mode. Records it
                    ' rejects are skipped.
                    If Not TryParseSOLRITRAChannelRecord(strLine, aryFields, intFrequency, intMode) Then Continue While
                    Dim strCall As String = GetBaseCallsign(aryFields(0))
                    Dim dblFreqMHz As Double = intFrequency / 1000

                    ' Only modes the caller passed in intAllowableModes are kept.
                    If Not intAllowableModes.Contains(intMode) Then Continue While

                    ' Any non-empty text from ValidateGridSquare causes the record to be skipped.
                    Dim strGrid As String = ValidateGridSquare(aryFields(intColGridSquare))
                    If strGrid <> "" Then Continue While

                    Dim strServiceCode As String = MapServiceCode(aryFields(intColServiceCode))
                    If Not VerifyServiceCode(strServiceCode) Then Continue While

                    ' The same skip-zone rule appears in IsViableChannel, written with a 7000000
                    ' threshold there. Here the frequency has been divided by 1000 first, so both
                    ' rules use the same 7 MHz boundary. A station counts as in the skip zone
                    ' below that frequency when its range is under 50. At any frequency, a range
                    ' under 30 also counts.
                    Dim objRB As RangeBearing = RangeAndBearing(aryFields(1))
                    Dim blnWithinSkipZone As Boolean = False
                    If dblFreqMHz < 7000 And objRB.intRange < 50 Then
                        blnWithinSkipZone = True
                    ElseIf objRB.intRange < 30 Then
                        blnWithinSkipZone = True
                    End If
                    Dim intPathQuality As Integer
                    Dim intPathReliability As Integer
                    ' Skip-zone stations get a quality derived from frequency alone. At 3.5 MHz
                    ' (3500000), 3500 / 1500 rounds to 2, giving 101 − 2 = 99. IsViableChannel
                    ' also subtracts the range term.
                    If blnWithinSkipZone Then
                        intPathQuality = 101 - CInt(dblFreqMHz / 1500)
                        intPathReliability = intPathQuality
                    ElseIf dicPathQuality.ContainsKey(aryFields(intColGridSquare) & "." & aryFields(2)) Then
                        Dim aryPQE() As PathQualityEntry = dicPathQuality(aryFields(1) & "." & aryFields(2))
                        Dim intHour As Integer = NearestHour()
                        intPathQuality = aryPQE(intHour).intQuality
                        intPathReliability = aryPQE(intHour).intReliability
                    Else
                        intPathQuality = 0
                        intPathReliability = 0
                    End If
                    Dim objChannel As HFChannel = MakeHFChannel(aryFields, intFrequency, intMode)
                    objChannel.PathQuality = intPathQuality
                    ' The stored quality and reliability are capped at 99. The SortOrder on the
                    ' next lines uses the uncapped intPathQuality.
                    If objChannel.PathQuality > 99 Then objChannel.PathQuality = 99
                    objChannel.PathReliability = intPathReliability
                    If objChannel.PathReliability > 99 Then objChannel.PathReliability = 99
                    objChannel.Bearing = objRB.intBearing
                    objChannel.Range = objRB.intRange
                    ' The ranking score is path quality plus the bias from
                    ' ChannelQualityAdjustment. ChannelIndex is only provisional here; it is
                    ' reassigned after the sort.
                    objChannel.SortOrder = intPathQuality + ChannelQualityAdjustment(objChannel)
                    objChannel.ChannelIndex = intNumChannels
                    lstHFChannels.Add(objChannel)
                    intNumChannels += 1
                Catch ex As Exception
                    strLoadError = "Exception setting up channels: " & Err.Description
                    Exceptions("BestChannel.LoadChannelsThread Exception setting up channels: " & Err.Description, True)
                End Try
            End While
            ReDim Preserve aryHFChannels(0 To intNumChannels - 1)
            'Now sort all of the channels in order of quality
            AdjustByFrequency(lstHFChannels)
            Try
                lstHFChannels.Sort(New CompareChannel)
            Catch ex As Exception
                Exceptions("BestChanel.LoadChannelsThread sort channels exception: " & Err.Description, True)
            End Try
            Try
                ReDim aryHFChannels(0 To intNumChannels - 1)
                Dim I As Integer = 0
                For Each objChannel As HFChannel In lstHFChannels
                    objChannel.ChannelIndex = I 'Set the index in the sorted array of where this channel is
                    aryHFChannels(I) = objChannel
                    I += 1
                Next
            Catch ex As Exception
                Exceptions("BestChanel.LoadChannelsThread Set up array of HFChannels: " & Err.Description, True)
            End Try
            ' The rebuilt SortOrder values already include the loaded statistics, so both flags
            ' start clean.
            blnNeedFlush = False
            blnNewStats = False
            If intNumChannels = 0 Then
                strLoadError = "There are no channels that meet the selection criteria"
            End If
        End SyncLock
        blnChannelLoadRunning = False
    End Sub

    ''' <summary>
    ''' The first pass picks one preferred channel per callsign. A lower frequency wins even if its
    ''' quality is intDifference lower. A higher frequency must beat the current choice by more than
    ''' intDifference. A channel with range under 100 adds 1 to this tolerance. For example, with a
    ''' range of 80 and the current choice at 60, a lower frequency with 59 wins, and a higher one
    ''' needs 62.
    ''' </summary>
    Private Sub AdjustByFrequency(lstChannels As List(Of HFChannel))
        'For the same SOLRITRA, adjust the sort order of the less desirable frequencies so they come after more desirable frequencies
        Dim intDifference As Integer = 0
        Dim dicCallsignChannel As New Dictionary(Of String, HFChannel)

        'The following loop finds the best channel for each callsign
        For Each objChannel As HFChannel In lstChannels
            Dim strCallsign As String = objChannel.Callsign
            If dicCallsignChannel.ContainsKey(strCallsign) Then
                Dim objBestChannel As HFChannel = dicCallsignChannel(strCallsign)
                Dim intTotalDifference As Integer = intDifference
                If objChannel.Range < 100 Then intTotalDifference += 1
                If objChannel.Frequency < objBestChannel.Frequency Then
                    If objChannel.PathQuality >= objBestChannel.PathQuality - intTotalDifference Then
                        dicCallsignChannel(strCallsign) = objChannel
                    End If
                ElseIf objChannel.Frequency > objBestChannel.Frequency Then
                    If objChannel.PathQuality > objBestChannel.PathQuality + intTotalDifference Then
                        dicCallsignChannel(strCallsign) = objChannel
                    End If
                Else
                    'Same frequency
                    If objChannel.PathQuality > objBestChannel.PathQuality Then
                        dicCallsignChannel(strCallsign) = objChannel
                    End If
                End If
            Else
                dicCallsignChannel.Add(strCallsign, objChannel)
            End If
        Next
        'The following loop reduces the quality for less desirable frequencies for the same callsign
        For Each objChannel As HFChannel In lstChannels
            Dim objBestChannel As HFChannel = dicCallsignChannel(objChannel.Callsign)
            If objChannel.Frequency <> objBestChannel.Frequency Then
                If objChannel.SortOrder >= objBestChannel.SortOrder Then objChannel.SortOrder = objBestChannel.SortOrder - 1
            End If
        Next
        dicCallsignChannel.Clear()
    End Sub

    ''' <summary>
    ''' Returns an integer bias for SortOrder. Each part is clamped by LimitAdjustment, and then the
    ''' total is clamped again. Channels with no stats record still get the favourite, MPS and
    ''' signal width terms.
    ''' </summary>
    Private Function ChannelQualityAdjustment(objChannel As HFChannel) As Integer
        Dim dblAdjust As Double = 0
        Dim objChannelStats As ChannelStats = FindChannelStats(objChannel.Callsign, objChannel.Frequency, False)
        If objChannelStats IsNot Nothing Then
            Dim dblSuccessAdjust As Double
            ' With at least 5 successes and 5 failures, the success term is logarithmic: 20
            ' successes and 5 failures give 10 × log10(4) ≈ 6.0. With fewer of either, it is the
            ' plain difference: 2 successes and 5 failures give −3, which the next line doubles to
            ' −6.
            If objChannelStats.intNumSuccess >= 5 And objChannelStats.intNumFail >= 5 Then
                dblSuccessAdjust = 10.0 * Math.Log10(objChannelStats.intNumSuccess / objChannelStats.intNumFail)
            Else
                dblSuccessAdjust = objChannelStats.intNumSuccess - objChannelStats.intNumFail
            End If
            If dblSuccessAdjust < 0 Then dblSuccessAdjust *= 2  'Give more weight to prior failures than to prior successes
            dblAdjust += LimitAdjustment(dblSuccessAdjust)
            Dim dblSNRAdjust As Double
            ' SNR takes priority over speed, but only with more than 2 samples on this channel and
            ' at least 5 channels with SNR overall. For example, a channel SNR of 8 against an
            ' average of 5 gives 0.6 × 3 = 1.8. An SNR below dblMinAutoSNR takes a further 2 off.
            If objChannelStats.intSNRcount > 2 And intNumSNR >= 5 Then
                Dim dblThisSNR As Double = objChannelStats.dblSNRtotal / objChannelStats.intSNRcount
                dblSNRAdjust = 0.6 * (dblThisSNR - dblSNRaverage)
                If dblThisSNR < dblMinAutoSNR Then dblSNRAdjust -= 2
                dblAdjust += LimitAdjustment(dblSNRAdjust)
            ElseIf objChannelStats.dblConnectionSpeed > 0 And dblSpeedAverage > 0 And dblSpeedStdDev > 0 Then
                Dim dblSpeedDif As Double = objChannelStats.dblConnectionSpeed - dblSpeedAverage
                Dim dblSpeedAdjust As Double = 0.3 * (dblSpeedDif / dblSpeedStdDev)
                dblAdjust += LimitAdjustment(dblSpeedAdjust)
            End If
            ' The history part fades linearly with the age of the last call. At 15 days with a
            ' 30-day expiry it is halved, and at or past the expiry it drops to 0. Favourite and
            ' width terms are added afterwards and are not faded.
            Dim dblAge As Double = (Date.Now - objChannelStats.dttLastCall).TotalDays
            Dim dblFuzz As Double = 1.0 - (dblAge / dblBestChannelExpireDays)
            If dblFuzz < 0 Then dblFuzz = 0
            dblAdjust *= dblFuzz
        End If
        'Now look for favorite channel
        Dim dblFavorite As Double = 0.0
        ' Only the first matching favourite counts. It adds 2 for a green-quality path with no
        ' negative history, or 1 for a path that reaches at least yellow.
        For Each objFavorite As FavoriteChannel In lstFavoriteChannels
            If objChannel.Callsign = objFavorite.strCallsign And objChannel.Frequency = objFavorite.intFrequency Then
                If objChannel.PathQuality >= intMinQualityGreen And dblAdjust >= 0 Then
                    dblFavorite = dblFavorite + 2
                Else
                    If objChannel.PathQuality >= intMinQualityYellow Then
                        dblFavorite = dblFavorite + 1
                    End If
                End If
                Exit For
            End If
        Next
        ' In radio-only mode, an MPS registered by the operator adds 4 under the same green
        ' condition, or 1 at yellow.
        If blnRadioOnly And dicMyMPS IsNot Nothing Then
            If dicMyMPS.ContainsKey(objChannel.Callsign) Then
                If objChannel.PathQuality >= intMinQualityGreen And dblAdjust >= 0 Then
                    dblFavorite = dblFavorite + 4
                ElseIf objChannel.PathQuality >= intMinQualityYellow Then
                    dblFavorite = dblFavorite + 1
                End If
            End If
        End If
        dblAdjust += LimitAdjustment(dblFavorite)
        ' Narrow modes under 1000 lose 3, and wide modes over 2400 gain 1.
        Dim intSignalwidth As Integer = objSELSALORInterop.SignalWidth(objChannel.ModeCode)
        If intSignalwidth < 1000 Then
            dblAdjust -= 3
        ElseIf intSignalwidth > 2400 Then
            dblAdjust += 1
        End If

        dblAdjust = LimitAdjustment(dblAdjust)
        ' CInt rounds halves to the nearest even number, so a total of 2.5 becomes 2.
        Return CInt(dblAdjust)
    End Function

    ''' <summary>
    ''' Clamps to ±dblLimit. A limit of 0 or below, the default, uses intBestChanMaxBias.
    ''' </summary>
    Private Function LimitAdjustment(dblAdjust As Double, Optional dblLimit As Double = 0) As Double
        If dblLimit <= 0 Then dblLimit = intBestChanMaxBias
        If dblAdjust > dblLimit Then
            dblAdjust = dblLimit
        ElseIf dblAdjust < -dblLimit Then
            dblAdjust = -dblLimit
        End If
        Return dblAdjust
    End Function
    ''' <summary>
    ''' Scans aryHFChannels from the cursor for the first channel that passes the MPS filters and
    ''' IsViableChannel. The cursor is not advanced past a returned channel, so calling again
    ''' without intStartIndex returns the same one. To move on, pass a start index beyond the
    ''' returned ChannelIndex.
    ''' </summary>
    Public Function NextBestChannel(blnRadioOnly As Boolean, Optional intStartIndex As Integer = -1) As HFChannel
        'Return the next best channel in order of declining path quality 
        If intStartIndex >= 0 Then
            intBestIndex = intStartIndex
        End If
        Do While intBestIndex < intNumChannels
            Dim objTempChannel As HFChannel = aryHFChannels(intBestIndex)
            Dim blnUseChannel As Boolean = True
            ' In radio-only mode, stations not on the available MPS list are skipped. When
            ' blnBestChanOnlyMPS is set, stations not registered by the operator are skipped too.
            If blnRadioOnly And dicAvailableMPS IsNot Nothing Then
                If dicAvailableMPS.ContainsKey(objTempChannel.Callsign) = False Then blnUseChannel = False
                If blnBestChanOnlyMPS AndAlso Not dicMyMPS.ContainsKey(objTempChannel.Callsign) Then blnUseChannel = False
            End If
            If blnUseChannel AndAlso IsViableChannel(objTempChannel, True, True) Then
                objTempChannel.ChannelIndex = intBestIndex 'Store the best channel index
                Return objTempChannel
            End If
            intBestIndex += 1
        Loop
        'No channel found
        Dim objChannel As New HFChannel
        objChannel.Callsign = ""
        Return objChannel
    End Function

    ''' <summary>
    ''' Works like NextBestChannel but is stateless: it starts at intChanIndex each time. It also
    ''' skips frequencies near a noted busy one and callsigns with more than one recorded failure.
    ''' </summary>
    Public Function BestAutoConnectChannel(blnRadioOnly As Boolean, intChanIndex As Integer) As HFChannel
        While intChanIndex < intNumChannels
            Dim objTempChannel As HFChannel = aryHFChannels(intChanIndex)
            Dim blnUseChannel As Boolean = True
            For Each intFreq As Integer In lstBusyFreq
                If Math.Abs(objTempChannel.Frequency - intFreq) <= 500 Then
                    blnUseChannel = False
                    Exit For
                End If
            Next
            If dicFailedCalls.ContainsKey(objTempChannel.Callsign) AndAlso dicFailedCalls(objTempChannel.Callsign) > 1 Then blnUseChannel = False
            If blnRadioOnly And dicAvailableMPS IsNot Nothing Then
                If dicAvailableMPS.ContainsKey(objTempChannel.Callsign) = False Then
                    blnUseChannel = False
                End If
                If blnBestChanOnlyMPS And dicMyMPS IsNot Nothing Then
                    If dicMyMPS.ContainsKey(objTempChannel.Callsign) = False Then
                        blnUseChannel = False
                    End If
                End If
            End If
            If blnUseChannel Then
                If IsViableChannel(objTempChannel, True, True) Then
                    objTempChannel.ChannelIndex = intChanIndex
                    Return objTempChannel
                End If
            End If
            intChanIndex += 1
        End While
        'No channel found
        Dim objChannel As New HFChannel
        objChannel.Callsign = ""
        Return objChannel
    End Function

    ''' <summary>
    ''' Returns False if a US amateur callsign would be outside its legal band, if the frequency is
    ''' outside every allowed range, or if the station is nearer than the minimum distance. It
    ''' recomputes the current hour's quality and rejects it below intBestChanMinPathQuality. On
    ''' success, it writes that quality into PathQuality, so a later selection compares the values
    ''' for the current hour.
    ''' </summary>
    Private Function IsViableChannel(stcChannel As HFChannel, blnCheckFrequency As Boolean, blnCheckRange As Boolean) As Boolean
        'See if channel frequency and distance meet automatic connect rules.  This function also sets the Path Quality in the
        'channel record. 
        If blnCheckFrequency Then
            If IsUSham(strMyCallsign) AndAlso CheckLegalUSFrequency(stcChannel.Frequency / 1000, stcChannel.BandWidth, False) <> "" Then
                Return False
            End If
            If lstAllowedFreq IsNot Nothing AndAlso lstAllowedFreq.Count > 0 Then
                Dim blnFoundMatch As Boolean = False
                For Each objRange As FreqRange In lstAllowedFreq
                    If stcChannel.Frequency >= objRange.dblLow And stcChannel.Frequency <= objRange.dblHigh Then
                        blnFoundMatch = True
                        Exit For
                    End If
                Next
                If Not blnFoundMatch Then
                    Return False
                End If
            End If
        End If
        ' A minimum distance of 0 or below disables this check. SelectAutoFrequency passes False
        ' here to allow a station the operator named even if it is close.
        If blnCheckRange AndAlso intBestChanMinDistance > 0 AndAlso RangeAndBearing(stcChannel.GridSquare).intRange < intBestChanMinDistance Then
            Return False
        End If
        Dim blnWithinSkipZone As Boolean = False
        If stcChannel.Frequency < 7000000 And stcChannel.Range < 50 Then
            blnWithinSkipZone = True
        ElseIf stcChannel.Range < 30 Then
            blnWithinSkipZone = True
        End If
        Dim intPathQuality As Integer
        ' Here the skip-zone quality also falls by one point per 6 units of range. At 3.5 MHz and
        ' range 24, this gives 101 − 2 − 4 = 95.
        If blnWithinSkipZone Then
            intPathQuality = 101 - CInt(stcChannel.Frequency / 1500000)
            intPathQuality = intPathQuality - (stcChannel.Range \ 6)
        ElseIf dicPathQuality.ContainsKey(stcChannel.GridSquare & "." & stcChannel.Frequency.ToString) Then
            Dim aryPQE() As PathQualityEntry = dicPathQuality(stcChannel.GridSquare & "." & stcChannel.Frequency.ToString)
            Dim intHour As Integer = NearestHour()
            intPathQuality = aryPQE(intHour).intQuality
        Else
            intPathQuality = 0
        End If
        If intPathQuality < intBestChanMinPathQuality Then
            Return False
        Else
            stcChannel.PathQuality = intPathQuality
            Return True
        End If

    End Function
    ''' <summary>
    ''' Range and bearing are computed from the record's grid square. Bandwidth comes from the
    ''' signal width of the mode.
    ''' </summary>
    Private Function MakeHFChannel(strTokens() As String, intFrequency As Integer, intMode As Integer) As HFChannel
        'Make an HF Channel object based upon data found in SOLRITRA Channels.dat
        Dim objHFChannel As New HFChannel
        Dim objRB As RangeBearing = RangeAndBearing(strTokens(intColGridSquare))

        objHFChannel.Callsign = strTokens(intColCallsign)
        objHFChannel.GridSquare = strTokens(intColGridSquare)
        objHFChannel.Frequency = intFrequency
        objHFChannel.ModeCode = intMode
        objHFChannel.Mode = ModeToString(objHFChannel.ModeCode)
        objHFChannel.BandWidth = objSELSALORInterop.SignalWidth(objHFChannel.ModeCode)
        objHFChannel.Range = objRB.intRange
        objHFChannel.Bearing = objRB.intBearing
        Return objHFChannel
    End Function

    ''' <summary>
    ''' "(Auto)" as the callsign picks the best viable channel of any station. "(Auto)" as the
    ''' frequency picks the best frequency for the named station. Otherwise the frequency text must
    ''' be an integer, or Convert.ToInt32 throws. It returns Nothing if no loaded channel matches.
    ''' </summary>
    Public Function MakeAutoPollChannel(objPoll As AutoPollEntry) As HFChannel
        If objPoll.strCallsign = "(Auto)" Then
            Return SelectAutoSolritraAndFrequency()
        End If

        If objPoll.strFrequency = "(Auto)" Then
            Return SelectAutoFrequency(objPoll.strCallsign)
        End If

        Dim intFrequency As Integer = Convert.ToInt32(objPoll.strFrequency.Trim)
        For I As Integer = 0 To intNumChannels - 1
            Dim stcChannel As HFChannel = aryHFChannels(I)
            If stcChannel.Callsign = objPoll.strCallsign And stcChannel.Frequency = intFrequency Then
                Return stcChannel
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses by current PathQuality, not SortOrder, so stats and favourites do not influence it.
    ''' Ties keep the earlier channel. The comparison is strict against a start of 0, so a channel
    ''' with quality 0 is never chosen and the result can be Nothing.
    ''' </summary>
    Public Function SelectAutoSolritraAndFrequency(Optional intStartIndex As Integer = 0) As HFChannel
        Dim intMaxQuality As Integer = 0
        Dim stcMaxChannel As HFChannel = Nothing
        For I As Integer = intStartIndex To intNumChannels - 1
            Dim stcChannel As HFChannel = aryHFChannels(I)
            If IsViableChannel(stcChannel, True, True) Then
                If stcChannel.PathQuality > intMaxQuality Then
                    stcMaxChannel = stcChannel
                    intMaxQuality = stcChannel.PathQuality
                    stcMaxChannel.ChannelIndex = I
                End If
            End If
        Next
        Return stcMaxChannel
    End Function

    ''' <summary>
    ''' Same rule as SelectAutoSolritraAndFrequency but limited to one callsign, and without the minimum
    ''' distance check. ChannelIndex is left as stored.
    ''' </summary>
    Private Function SelectAutoFrequency(strCallsign As String) As HFChannel
        Dim intMaxQuality As Integer = 0
        Dim stcMaxChannel As HFChannel = Nothing
        For I As Integer = 0 To intNumChannels - 1
            Dim stcChannel As HFChannel = aryHFChannels(I)
            If stcChannel.Callsign = strCallsign AndAlso IsViableChannel(stcChannel, True, False) Then
                If stcChannel.PathQuality > intMaxQuality Then
                    stcMaxChannel = stcChannel
                    intMaxQuality = stcChannel.PathQuality
                End If
            End If
        Next
        Return stcMaxChannel
    End Function
    ''' <summary>
    ''' Blocks while pumping messages, the same way LoadChannels does, until LoadChannelStatsThread
    ''' finishes.
    ''' </summary>
    Public Sub LoadChannelStats()
        blnStatsLoadRunning = True
        Dim tLoadStats As New Thread(AddressOf LoadChannelStatsThread)
        tLoadStats.IsBackground = True
        tLoadStats.Priority = ThreadPriority.BelowNormal
        tLoadStats.Start()
        While blnStatsLoadRunning
            Thread.Sleep(50)
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' Rebuilds dicChannelStats from StationStatistics.dat and recomputes the speed and SNR
    ''' averages that ChannelQualityAdjustment uses. The file path is set before the existence
    ''' check, so SaveChannelStats can create the file later even when none exists yet.
    ''' </summary>
    Public Sub LoadChannelStatsThread()
        Try
            dicChannelStats = New Dictionary(Of String, ChannelStats)
            blnNeedFlush = False
            strStationStatsFile = strDataDirectory & "StationStatistics.dat"
            If Not System.IO.File.Exists(strStationStatsFile) Then Exit Sub
            Dim strAllStats() As String
            Try
                strAllStats = System.IO.File.ReadAllLines(strStationStatsFile)
            Catch ex As Exception
                Exceptions("[BestChannel.LoadChannelStatsThread] Unable to read StationStatistics.dat: " & ex.Message, True)
                Exit Sub
            End Try
            dblSpeedAverage = 0.0
            Dim dblSpeedTotalSqr As Double = 0.0
            Dim intNumChannelTypes As Integer = 0
            dblSNRaverage = 0.0
            Dim dblSNRtotalSqr As Double = 0.0
            intNumSNR = 0

            For Each strRecord As String In strAllStats
                Dim objStats As ChannelStats = Nothing
                ' Unreadable records are dropped and set blnNeedFlush, so the next save rewrites
                ' the file without them.
                If TryParseChannelStatsRecord(strRecord, objStats) Then
                    Dim strKey As String = objStats.strCallsign
                    If objStats.intFrequency > 0 Then
                        strKey = strKey & "_" & objStats.intFrequency.ToString
                    End If
                    ' Records whose last call is older than dblBestChannelExpireDays are left out.
                    ' The next save then removes them from the file.
                    If (Date.UtcNow - objStats.dttLastCall).TotalDays < dblBestChannelExpireDays Then
                        'Record is not expired
                        Dim blnStoreSuccess As Boolean = False
                        SyncLock objChannelLock
                            If Not dicChannelStats.ContainsKey(strKey) Then
                                dicChannelStats.Add(strKey, objStats)
                                blnStoreSuccess = True
                            End If
                        End SyncLock
                        ' For a duplicate key, the first record is kept. Setting the flush flag
                        ' makes the next save write back a file without the duplicate.
                        If blnStoreSuccess = False Then
                            blnNeedFlush = True
                        Else
                            If objStats.dblConnectionSpeed > 0 Then
                                intNumChannelTypes += 1
                                dblSpeedAverage += objStats.dblConnectionSpeed
                                dblSpeedTotalSqr += objStats.dblConnectionSpeed * objStats.dblConnectionSpeed
                            End If
                            If objStats.intSNRcount > 1 Then
                                intNumSNR += 1
                                Dim dblSNR As Double = objStats.dblSNRtotal / objStats.intSNRcount
                                dblSNRaverage += dblSNR
                                dblSNRtotalSqr += dblSNR * dblSNR
                            End If
                        End If
                    End If
                Else
                    blnNeedFlush = True
                End If
            Next
            ' The population standard deviation is the square root of the mean of squares minus
            ' the squared mean. Speeds 100 and 300 give a mean of 200, and the mean of squares is
            ' 50000. 50000 − 40000 = 10000, so the deviation is 100. With fewer than two values,
            ' the previous deviation stays in place.
            If intNumChannelTypes >= 2 Then
                dblSpeedAverage /= intNumChannelTypes
                dblSpeedStdDev = Math.Sqrt((dblSpeedTotalSqr / intNumChannelTypes) - (dblSpeedAverage * dblSpeedAverage))
            End If
            If intNumSNR >= 2 Then
                dblSNRaverage /= intNumSNR
                dblSNRStdDev = Math.Sqrt((dblSNRtotalSqr / intNumSNR) - (dblSNRaverage * dblSNRaverage))
            End If
        Catch ex As Exception
            Exceptions("[BestChannel.LoadChannelStatsThread] " & ex.Message, True)
        Finally
            blnStatsLoadRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless something changed and LoadChannelStatsThread has set the file path.
    ''' Otherwise it waits while pumping messages, like the load wrappers.
    ''' </summary>
    Public Sub SaveChannelStats()
        If Not blnNeedFlush Or strStationStatsFile = "" Then Exit Sub
        blnSaveRunning = True
        Dim tSaveStats As New Thread(AddressOf SaveChannelStatsThread)
        tSaveStats.IsBackground = True
        tSaveStats.Priority = ThreadPriority.BelowNormal
        tSaveStats.Start()
        While blnSaveRunning
            Thread.Sleep(50)
            Application.DoEvents()
        End While
    End Sub

    Private Sub SaveChannelStatsThread()
        SyncLock objChannelLock 'This is a kluge; it should lock the dictionary not objChannelLock which is used for something else
            Dim objStringBuilder As New System.Text.StringBuilder
            ' Each record is written as ten fields, each followed by "|". The whole file is
            ' replaced in one write, and a write failure is logged and left for the next save.
            For Each kvpKeyValue As KeyValuePair(Of String, ChannelStats) In dicChannelStats
                Dim objItem As ChannelStats = kvpKeyValue.Value
                objStringBuilder.Append(objItem.strCallsign & "|")
                objStringBuilder.Append(objItem.intFrequency.ToString & "|")
                objStringBuilder.Append(objItem.intNumSuccess.ToString & "|")
                objStringBuilder.Append(objItem.intNumFail.ToString & "|")
                objStringBuilder.Append(FormatNetworkDate(objItem.dttLastCall) & "|")
                objStringBuilder.Append(FormatNetworkDate(objItem.dttLastSuccess) & "|")
                objStringBuilder.Append(FormatNetworkDate(objItem.dttLastFail) & "|")
                objStringBuilder.Append(objItem.dblConnectionSpeed.ToString("0.0") & "|")
                objStringBuilder.Append(objItem.intSNRcount.ToString & "|")
                objStringBuilder.Append(objItem.dblSNRtotal.ToString("0.0") & "|")
                objStringBuilder.AppendLine()
            Next
            ' The flag is cleared before the write and set again if the write fails, so the next
            ' save tries again.
            blnNeedFlush = False
            Try
                System.IO.File.WriteAllText(strStationStatsFile, objStringBuilder.ToString)
            Catch ex As Exception
                Exceptions("BestChannel.SaveChannelStatsThread Exception writing to file " & strStationStatsFile & Err.Description, True)
                blnNeedFlush = True
            End Try
        End SyncLock
        blnSaveRunning = False
    End Sub

    ''' <summary>
    ''' Passing frequency 0 records against the callsign alone. Speed is smoothed with weight 3:1
    ''' toward the old value: an old 200 with a new 400 gives (600 + 400) / 4 = 250. A speed of 0 or
    ''' below is ignored.
    ''' </summary>
    Public Sub NoteGoodConnect(strCallsign As String, Optional intFreq As Integer = 0, Optional dblSpeed As Double = -1, Optional intSNRcount As Integer = 0, Optional dblSNRtotal As Double = 0)
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        objStats.intNumSuccess += 1
        objStats.dttLastSuccess = Date.Now
        objStats.dttLastCall = Date.Now
        objStats.intSNRcount += intSNRcount
        objStats.dblSNRtotal += dblSNRtotal
        If dblSpeed > 0.0 Then
            If objStats.dblConnectionSpeed > 0.0 Then
                objStats.dblConnectionSpeed = (3 * objStats.dblConnectionSpeed + dblSpeed) / 4
            Else
                objStats.dblConnectionSpeed = dblSpeed
            End If
        End If
        blnNeedFlush = True
        blnNewStats = True
    End Sub

    ''' <summary>
    ''' A busy result counts separately from a failure, so it does not change the success term or
    ''' dicFailedCalls. It does mark the frequency busy for BestAutoConnectChannel.
    ''' </summary>
    Public Sub NoteBusyConnect(strCallsign As String, Optional intFreq As Integer = 0)
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        NoteBusyFrequency(intFreq)
        objStats.intNumBusy += 1
        If objStats.dttFirstFail = Nothing Then
            objStats.dttFirstFail = Date.Now
        End If
        objStats.dttLastFail = Date.Now
        objStats.dttLastCall = Date.Now
        blnNeedFlush = True
        blnNewStats = True
    End Sub

    Public Sub NoteBusyFrequency(intFreq As Integer)
        If intFreq > 0 Then
            lstBusyFreq.Add(intFreq)
        End If
    End Sub

    ''' <summary>
    ''' Besides the stats, this raises the callsign's failure count. The second failure of a session
    ''' makes BestAutoConnectChannel skip that station.
    ''' </summary>
    Public Sub NoteFailedConnect(strCallsign As String, intFreq As Integer, intQuality As Integer, Optional intSNRcount As Integer = 0, Optional dblSNRtotal As Double = 0)
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        objStats.intSNRcount += intSNRcount
        objStats.dblSNRtotal += dblSNRtotal
        objStats.intNumFail += 1
        If objStats.dttFirstFail = Nothing Then
            objStats.dttFirstFail = Date.Now
        End If
        objStats.dttLastFail = Date.Now
        objStats.dttLastCall = Date.Now
        If dicFailedCalls.ContainsKey(strCallsign) Then
            dicFailedCalls(strCallsign) += 1
        Else
            dicFailedCalls.Add(strCallsign, 1)
        End If
        blnNeedFlush = True
        blnNewStats = True
    End Sub

    ''' <summary>
    ''' Adds SNR samples without counting a connection or updating the last call time, so the age
    ''' fade is unaffected.
    ''' </summary>
    Public Sub NoteSNR(strCallsign As String, intFreq As Integer, intNumSNR As Integer, dblSNRtotal As Double)
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        objStats.intSNRcount += intNumSNR
        objStats.dblSNRtotal += dblSNRtotal
        blnNeedFlush = True
        blnNewStats = True
    End Sub

    ''' <summary>
    ''' With blnMakeNew False, an unknown key returns Nothing. ChannelQualityAdjustment relies on
    ''' this so that scoring does not create empty records. Otherwise a new record is created under
    ''' the lock and stored, so the caller's changes go into the dictionary.
    ''' </summary>
    Private Function FindChannelStats(strCallsign As String, Optional intFreq As Integer = 0, Optional blnMakeNew As Boolean = True) As ChannelStats
        Dim strKey As String = strCallsign
        If intFreq > 0 Then
            strKey = strKey & "_" & intFreq.ToString
        End If
        Dim objStats As ChannelStats = Nothing
        If dicChannelStats.ContainsKey(strKey) Then
            Return dicChannelStats(strKey)
        Else
            If blnMakeNew Then
                objStats = New ChannelStats
                objStats.strCallsign = strCallsign
                objStats.intFrequency = intFreq
                SyncLock objChannelLock
                    dicChannelStats.Add(strKey, objStats)
                End SyncLock
            End If
            Return objStats
        End If
    End Function

End Class

Option Compare Text
Imports System.IO
Imports System.Threading
Imports SOLRITRA_Express.Globals

''' <summary>
''' Ranks channels from the path and channel files, stored statistics and favourites, and keeps
''' per-station and per-frequency connect statistics.
''' </summary>
Public Class BestChannel
    Private intNumChannels As Integer = 0 'Number of channels returned
    Private intBestIndex As Integer = 0 'Index of the next best channel
    Private blnSaveRunning As Boolean = False 'Flag that we are currently flushing to disk
    Private blnStatsLoadRunning As Boolean = False 'Flag that we are currently loading channel statistics
    Private blnChannelLoadRunning As Boolean = False 'Flag that we are currently loading channel data
    Private strLoadError As String = "" 'Load error, if any
    Private intColCallsign As Integer = 0 'Column for callsign
    Private intColGridSquare As Integer = 1 'Column for grid square
    Private intColFrequency As Integer = 2 'Column for current frequency offset
    Private intColMode As Integer = 3 'Column for mode number
    Private intColHours As Integer = 4 'Column for hours of online data
    Private intColServiceCode As Integer = 5 'Column for service code
    Private intColQuality As Integer = 6 'Column for neighbor quality (not used)
    Private lstFavoriteChannels As New List(Of FavoriteChannel)

    ' Array of HFChannel objects containing the best channels
    Private aryHFChannels() As HFChannel
    'Dictionary of path quality estimates for various grid squares
    'Path quality is indexed by: 24 elements, one per hour, in UTC
    Private dicPathQuality As New Dictionary(Of String, PathQualityEntry())
    'Dictionary of available radio-only MPS.  If not nothing, key is the callsign
    'of a radio-only MPS
    Private dicAvailableMPS As SortedDictionary(Of String, MPSinfo)
    'Dictionary of this station's radio-only MPS. If not nothing, key and value are the callsign
    'of each MPS.  Only contains the first 3 received
    Private dicMyMPS As Dictionary(Of String, String)

    ''' <summary>
    ''' The key is the callsign, or callsign_frequency in Hz when a frequency is known.
    ''' </summary>
    Private dicChannelStats As New Dictionary(Of String, ChannelStats) 'Dictionary of past telnet channel performance. The index is the callsign
    Private lstAllowedFreq As New List(Of FreqRange) 'List of allowed frequency ranges for telnet/packet
    Private strStationStatsFile As String = "" 'Name of telnet channel stats file
    Private blnNeedFlush As Boolean = False 'Flag that the statistics need to be flushed to disk
    Private blnNewStats As Boolean = False 'Flag that new stats are available
    Private objChannelLock As Object = New Object() 'Lock for accessing the channel statistics dictionary
    Private intAllowableModes As Integer() 'Array of allowable modes to use
    Private blnRadioOnly As Boolean 'Flag radio-only station requesting channels
    Private dblSpeedAverage As Double = 0 'Average speed of past successful connects
    Private dblSpeedStdDev As Double = 1 'Std Dev of speed of past successful connects
    Private dblSNRaverage As Double = 0 'Average SNR of past successful connects
    Private dblSNRStdDev As Double = 1 'Std Dev of SNR of past successful connects
    Private intNumSNR As Integer = 0 'Number of past connects for which we have SNR data
    ''' <summary>
    ''' Failure count per callsign. Excluded stations are entered with 99.
    ''' </summary>
    Private dicFailedCalls As New Dictionary(Of String, Integer) 'Dict of calls to failed connect attempts for one autoconnect
    ''' <summary>
    ''' Frequencies in Hz, added by NoteBusyFrequency.
    ''' </summary>
    Private lstBusyFreq As New List(Of Integer) 'List of busy frequencies to avoid

    ''' <summary>
    ''' Both values are 0-99, and a quality of 0 means no data for that hour.
    ''' </summary>
    Public Class PathQualityEntry 'PathQualityEntry: path quality and reliability estimates for one time slot
        ' Value 0-99 indicating the path quality.  0 is no information.
        Public intQuality As Integer
        ' Value 0-99 indicating the confidence level in the quality estimate.
        Public intReliability As Integer
    End Class

    ''' <summary>
    ''' After loading, both ends are in Hz.
    ''' </summary>
    Public Class FreqRange
        'Class FreqRange: lower and upper frequency, used for defining selected frequency ranges
        Public dblLow As Double 'Lower end of frequency range
        Public dblHigh As Double 'Upper end of frequency range
    End Class

    ''' <summary>
    ''' Set by every note except NoteSNR, and cleared at the end of each channel load.
    ''' </summary>
    Public Function NewStats() As Boolean
        'Return the new stats flag to the caller
        Return blnNewStats
    End Function

    Public Function LoadChannels(ByVal intAllowableModesArg() As Integer, blnRadioOnlyArg As Boolean, Optional ByVal aryFavoriteChannels() As String = Nothing) As String
        'Load the list of best channels.
        'intAllowableModesArg: array of integers indicating the allowable operating modes. These
        'integers are internal to the program
        'blnRadioOnly: True if radio-only mode has been requested.

        lstFavoriteChannels = SetupFavoriteSOLRITRA(aryFavoriteChannels)

        intAllowableModes = intAllowableModesArg
        blnRadioOnly = blnRadioOnlyArg
        strLoadError = ""
        Dim objThread As New Thread(AddressOf LoadChannelsThread)
        objThread.Priority = ThreadPriority.BelowNormal
        blnChannelLoadRunning = True
        objThread.Start()
        ' This polls every 50 ms and pumps messages so the UI stays responsive while the worker
        ' runs.
        While blnChannelLoadRunning
            'Wait for the thread to complete
            Thread.Sleep(50)
            Application.DoEvents()
        End While

        'Done.  Load error will be blank if successful
        Return strLoadError
    End Function

    Private Function SetupFavoriteSOLRITRA(aryFavoriteChannels() As String) As List(Of FavoriteChannel)
        'Favorite format:
        '   RMScallsign @ FreqMhz

        lstFavoriteChannels = New List(Of FavoriteChannel)
        If aryFavoriteChannels Is Nothing Then Return lstFavoriteChannels
        For Each strFavorite As String In aryFavoriteChannels
            Dim objFavChannel As FavoriteChannel = ParseFavorite(strFavorite)
            If Not objFavChannel Is Nothing Then
                'Valid favorite
                lstFavoriteChannels.Add(objFavChannel)
            End If
        Next
        Return lstFavoriteChannels
    End Function

    Private Function ParseFavorite(strFavorite As String) As FavoriteChannel
        'Parse a favorite specification into a FavoriteChannel object
        'Returns nothing if not valid

        Dim aryTokens() As String = strFavorite.Split("@"c)
        ' A valid favourite has at least two space-separated tokens after '@'. Example: "CALL @
        ' 7103.5 X" gives 7103500, while "CALL @ 7103.5" is rejected.
        If aryTokens.Count < 2 Then Return Nothing 'Not enough information
        Dim strCallsign As String = aryTokens(0).Trim.ToUpper
        Dim aryTokens2 As String() = aryTokens(1).Trim.Split(" "c)
        If aryTokens2.Count < 2 Then Return Nothing 'Not proper format
        Dim intFrequency As Integer = 0
        Try
            intFrequency = CInt(ConvertStringToDouble(aryTokens2(0).Trim, "") * 1000)
        Catch ex As Exception
            'assume bad format
        End Try
        ' Unparsable text leaves 0, so the favourite is dropped rather than matched.
        If intFrequency = 0 Then Return Nothing
        Dim objFavorite As New FavoriteChannel With {
                .strCallsign = strCallsign,
                .intFrequency = intFrequency
                }

        Return objFavorite
    End Function

    Public Sub LoadChannelsThread()
        'Load the list of best channels.

        'Drop the existing size of the best channel list to zero, indicating
        'that channel-loading is in progress.
        intNumChannels = 0
        ' Reset the count first so NextBestChannel and the other pickers see no channels while the
        ' load runs. The flush below must stay outside the SyncLock: SaveChannelStats waits for a
        ' thread that takes objChannelLock, and would never get it while this thread holds it.
        intBestIndex = 0

        'If statistics are not flushed to disk, do so now
        If blnNeedFlush Then SaveChannelStats()

        'Set a lock to prevent access to the channels while we are working
        'Build the list of allowable frequencies to scan
        SyncLock objChannelLock
            'Load the array of allowable frequencies
            Dim aryAllowFreq() As String
            Try
                aryAllowFreq = File.ReadAllLines(strDataDirectory & "AutoConnectFreq.txt")
            Catch ex As Exception
                'Allow all frequencies if the file is unavailable
                ReDim aryAllowFreq(0)
                aryAllowFreq(0) = "3000-30000"
            End Try
            lstAllowedFreq.Clear()
            For Each strFreq As String In aryAllowFreq
                'Parse the range into two tokens
                If strFreq.Trim <> "" Then
                    Dim aryTokens() As String = strFreq.Split("-"c)
                    If aryTokens.Count = 2 Then
                        'Store the range
                        Dim objRange As New FreqRange
                        ' File values are in kHz and are stored in Hz. Example: "3000-30000"
                        ' becomes 3,000,000 to 30,000,000, which is compared with
                        ' HFChannel.Frequency.
                        objRange.dblLow = ConvertStringToDouble(aryTokens(0), "") * 1000
                        objRange.dblHigh = ConvertStringToDouble(aryTokens(1), "") * 1000
                        lstAllowedFreq.Add(objRange)
                    End If
                End If
            Next

            'Load the list of excluded SOLRITRA and treat them as failed calls
            Dim aryExcludedSOLRITRA() As String
            Try
                aryExcludedSOLRITRA = File.ReadAllLines(strDataDirectory & "AutoConnectExcludedSOLRITRA.txt")
                For Each strSOLRITRA As String In aryExcludedSOLRITRA
                    If strSOLRITRA.Trim <> "" AndAlso dicFailedCalls.ContainsKey(strSOLRITRA) = False Then
                        ' The value 99 makes BestAutoConnectChannel always skip these stations.
                        ' Names must match the channel callsign text exactly, because the
                        ' dictionary comparer is case-sensitive.
                        dicFailedCalls.Add(strSOLRITRA, 99)
                    End If
                Next
            Catch ex As Exception
                'Do nothing, we just won't exclude any
            End Try

            'Load radio-only stations if necessary
            If blnRadioOnly Then
                'Load the list of radio-only stations if not done so far
                If dicAvailableMPS Is Nothing Then
                    dicAvailableMPS = LoadAvailableMPS(True)
                    If dicAvailableMPS.Count = 0 Then
                        strLoadError =
                            "There are no known radio-only SOLRITRA.  You need to update the list of available MPS on the Files/Hybrid Network Parameters screen."
                        ' Every early exit must clear blnChannelLoadRunning, or LoadChannels polls
                        ' forever. Exit Sub inside SyncLock still releases the lock.
                        blnChannelLoadRunning = False
                        Exit Sub
                    End If
                End If

                'Load the list of our own MPS if not done
                If dicMyMPS Is Nothing Then
                    'Build list of our own MPS
                    dicMyMPS = New Dictionary(Of String, String)
                    ' Up to three MPS come from the INI section of the base callsign. Blank
                    ' entries are skipped, and a repeated value would make Add throw.
                    Dim aryCallsigns() As String = {"MPS1", "MPS2", "MPS3"}
                    For intJ As Integer = 0 To 2
                        Dim strMPS As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), aryCallsigns(intJ), "")
                        If strMPS <> "" Then
                            dicMyMPS.Add(strMPS, strMPS)
                        End If
                    Next
                End If

                If blnBestChanOnlyMPS And dicMyMPS.Count = 0 Then
                    strLoadError =
                        "You do not have any registered MPS.  You need to register MPS on the Files/Hybrid Network Parameters screen."
                    blnChannelLoadRunning = False
                    Exit Sub

                End If

            End If

            'Read the file defining best-path quality indexed by gridsquare and hour
            If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Path Indices.dat") = False Then
                'Don't have any data!
                blnChannelLoadRunning = False
                ' Without the path file the load ends with strLoadError blank and zero channels,
                ' so the caller sees an empty list, not an error.
                Exit Sub
            End If
            Dim strPaths As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Path Indices.dat")
            dicPathQuality.Clear()
            Dim objStringReader As New System.IO.StringReader(strPaths)
            Dim strBuf As String
            Do
                strBuf = objStringReader.ReadLine
                ' Comparing a String to Nothing with = also matches "", so a blank line ends the
                ' read and the lines after it are ignored. The same applies to the channel file
                ' below.
                If strBuf = Nothing Then Exit Do 'We are done
                'Parse the tab-delimited string with a callsign token and the remainder
                Dim aryTokens() As String = strBuf.Split(CChar(vbTab))
                'Add to the path quality dictionary if the line parsed into two parts and isn't a duplicate
                If aryTokens.Length >= 2 Then
                    If dicPathQuality.ContainsKey(aryTokens(0)) = False Then
                        'Break out the sub-tokens into an array indexed by hour, and each element indexed by 0=quality, 1=reliability
                        Dim aryEstimates() As String = aryTokens(1).Split("|"c)
                        ' Each line is key, tab, then 24 '|' fields, one per hour. Each field must
                        ' be "quality;reliability" with integer text. Lines with another count are
                        ' skipped, and the first line for a key wins.
                        If aryEstimates.Length = 24 Then
                            Dim aryPathQuality(23) As PathQualityEntry
                            For intHour As Integer = 0 To 23
                                Dim aryQualityReliability() As String = aryEstimates(intHour).Split(";"c)
                                Dim objEntry As New PathQualityEntry
                                'Convert strings to integers
                                objEntry.intQuality = Convert.ToInt32(aryQualityReliability(0))
                                objEntry.intReliability = Convert.ToInt32(aryQualityReliability(1))
                                aryPathQuality(intHour) = objEntry
                            Next

                            'Store in the dictionary
                            dicPathQuality.Add(aryTokens(0), aryPathQuality)
                        End If
                    End If
                End If
            Loop

            'Check the channels file to be sure it has been updated
            CheckSOLRITRAChannelsFile()

            'Read in the best channels
            If My.Computer.FileSystem.FileExists(strDataDirectory & "SOLRITRA Channels.dat") = False Then
                strLoadError = "Unable to open " & strDataDirectory & "SOLRITRA Channels.dat"
                blnChannelLoadRunning = False
                Exit Sub
            End If
            Dim strChannels As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "SOLRITRA Channels.dat")
            Dim lstTempChannels As New List(Of HFChannel)

            'Parse the channel list into a list of HFChannel objects, one object per channel
            intNumChannels = 0
            objStringReader = New System.IO.StringReader(strChannels)
            Do
                strBuf = objStringReader.ReadLine
                If strBuf Is Nothing Then Exit Do

                'Split the line into tokens
                Dim aryTokens() As String = strBuf.Split("|"c)
                ' Channel lines are '|' separated: callsign, grid square, frequency in Hz, mode,
                ' hours, and service code. Integer text is required in fields 2 and 3.
                If aryTokens.Length >= 6 Then
                    'Strip off the SSID and get the frequency
                    Dim strCallsign As String = GetBaseCallsign(aryTokens(0))
                    Dim intFreq As Integer = CInt(aryTokens(2))
                    Dim dblFreq As Double = ConvertStringToDouble(aryTokens(2), "Best channel") / 1000
                    Dim intMode As Integer = CInt(aryTokens(3))

                    'See if this is really an allowable channel
                    If intAllowableModes.Contains(intMode) Then
                        'Really allowable.  Make an HFChannel object
                        'Only if the grid square and service code check out
                        If ValidateGridSquare(aryTokens(intColGridSquare)) = "" Then
                            'Only allow channels with supported service codes
                            If VerifyServiceCode(MapServiceCode(aryTokens(intColServiceCode))) Then
                                Dim objRangeBearing As RangeBearing = RangeAndBearing(aryTokens(1))
                                'We will favor local signals at frequencies below 7 MHz to achieve short-skip propagation
                                Dim blnLocal As Boolean = False
                                ' This rule is repeated in IsViableChannel. dblFreq is in kHz here
                                ' and Frequency is in Hz there, so a change must be made in both
                                ' places.
                                If dblFreq < 7000 And objRangeBearing.intRange < 50 Then
                                    blnLocal = True
                                ElseIf objRangeBearing.intRange < 30 Then
                                    blnLocal = True
                                End If
                                Dim intPathQuality As Integer
                                Dim intPathReliability As Integer
                                If blnLocal Then
                                    'We are using a reasonable estimate of local propagation so derate based on freqency
                                    intPathQuality = 101 - CInt(dblFreq / 1500)
                                    intPathReliability = intPathQuality
                                Else
                                    'Determine the path indices for the current channel and store them with the HFChannel class
                                    If dicPathQuality.ContainsKey(aryTokens(intColGridSquare) & "." & aryTokens(2)) Then
                                        'Find the entry based on the current time, rounding to the nearest hour
                                        Dim aryPathEstimates() As PathQualityEntry =
                                                dicPathQuality(aryTokens(1) & "." & aryTokens(2))
                                        Dim intNow As Integer = NearestHour()
                                        intPathQuality = aryPathEstimates(intNow).intQuality
                                        intPathReliability = aryPathEstimates(intNow).intReliability
                                    Else
                                        'No data for this frequency
                                        intPathQuality = 0
                                        intPathReliability = 0
                                    End If
                                End If

                                'Here if everything checks out.

                                'Next, make an HFChannel object to represent this station 
                                Dim objHFChannel As HFChannel = MakeHFChannel(aryTokens)

                                'Add the path quality and reliability
                                objHFChannel.PathQuality = intPathQuality
                                If objHFChannel.PathQuality > 99 Then objHFChannel.PathQuality = 99
                                objHFChannel.PathReliability = intPathReliability
                                If objHFChannel.PathReliability > 99 Then objHFChannel.PathReliability = 99

                                'And the bearing and range
                                objHFChannel.Bearing = objRangeBearing.intBearing
                                objHFChannel.Range = objRangeBearing.intRange

                                'Also note the initial sort order
                                objHFChannel.SortOrder = intPathQuality + ChannelQualityAdjustment(objHFChannel)

                                'Note the original array element to ensure unique sort
                                'when array elements are identical
                                objHFChannel.ChannelIndex = intNumChannels

                                'And store the new object in the list
                                lstTempChannels.Add(objHFChannel)
                                intNumChannels += 1
                            End If
                        End If
                    End If
                End If

            Loop
            ReDim Preserve aryHFChannels(intNumChannels - 1)

            'Adjust sort order of channels for favor low or high frequency and
            'by PathQuality differences
            AdjustByFrequency(lstTempChannels)

            'Sort the channels in to order by their score from higher to lower
            lstTempChannels.Sort(New CompareChannel)

            ' With no channel passed, the upper bound is -1, which gives an empty array.
            ReDim aryHFChannels(intNumChannels - 1)
            Dim intI As Integer = 0
            For Each objChannel As HFChannel In lstTempChannels
                ' ChannelIndex now holds the sorted position. The load-order value set earlier
                ' only served the sort.
                objChannel.ChannelIndex = intI
                aryHFChannels(intI) = objChannel
                intI += 1
            Next

            'Success, flush any change in channel stats
            blnNeedFlush = False

            'No new stats
            blnNewStats = False

            If intNumChannels = 0 Then
                strLoadError = "There are no channels that meet the selection criteria"
            End If

        End SyncLock

        'And no load in progress
        blnChannelLoadRunning = False

    End Sub

    Private Sub AdjustByFrequency(lstChannels As List(Of HFChannel))
        'Adjust channel sort order based on frequency differences and PathQuality
        Dim intI As Integer = 0
        Dim dicLowHigh As New Dictionary(Of String, HFChannel)
        For Each objChannel As HFChannel In lstChannels
            'Key is callsign
            Dim strKey As String = objChannel.Callsign
            If dicLowHigh.ContainsKey(strKey) Then
                Dim objEntry As HFChannel = dicLowHigh(strKey)
                ' intI stays 0, so the margin intPBA is 1 for stations with range under 100 and 0
                ' otherwise. A lower frequency wins on a tie within the margin. A higher one must
                ' beat it by more than the margin. Example: the existing entry has quality 60 and
                ' range is 80; a lower frequency needs 59, a higher one needs 62.
                Dim intPBA As Integer = intI
                If objChannel.Range < 100 Then
                    intPBA += 1
                End If
                If objChannel.Frequency < objEntry.Frequency Then
                    'This is lower than the previous entry. 
                    'if Entry is the best of the lot then
                    If objChannel.PathQuality >= objEntry.PathQuality - intPBA Then
                        'It is, update
                        dicLowHigh(strKey) = objChannel
                    End If
                ElseIf objChannel.Frequency > objEntry.Frequency Then
                    'This is higher than the previous entry.
                    'if Entry is the best of the lot then
                    If objChannel.PathQuality > objEntry.PathQuality + intPBA Then
                        'It is, update
                        dicLowHigh(strKey) = objChannel
                    End If
                Else
                    'Same as the previous entry
                    If objChannel.PathQuality > objEntry.PathQuality Then
                        'And this one is the best so far
                        dicLowHigh(strKey) = objChannel
                    End If
                End If
            Else
                dicLowHigh.Add(strKey, objChannel)
            End If
        Next

        'Now walk the list to select the Low or High best entry
        For Each objChannel As HFChannel In lstChannels
            Dim objEntry As HFChannel = dicLowHigh(objChannel.Callsign)
            ' Entries on the chosen frequency, including other modes, keep their score. Every
            ' other frequency of the same callsign is capped one below the chosen entry, so the
            ' chosen one ranks first for that station.
            If objEntry.Frequency <> objChannel.Frequency Then
                'Not the best entry.  Undercut it by 1 if it is better than the best
                If objChannel.SortOrder >= objEntry.SortOrder Then objChannel.SortOrder = objEntry.SortOrder - 1
            End If
        Next

        dicLowHigh.Clear()
    End Sub

    Private Function ChannelQualityAdjustment(objChannel As HFChannel) As Integer
        Dim dblTotalAdjust As Double = 0

        '*** Compute adjustment for past performance statistics for this channel

        'Find the channel performance statistics
        Dim objStats As ChannelStats = FindChannelStats(objChannel.Callsign, objChannel.Frequency, False)
        If Not objStats Is Nothing Then
            'Have statistics for this station
            'First is the statistical significance mapper.  For fewer than 5 calls, we will consider no adjustment for the number of calls
            'experience
            Dim dblSignificance As Double
            ' The log ratio is used only when both counts are at least 5, so it never divides by
            ' zero. Example: 20 successes and 5 failures give 10*log10(4) = 6.0. With 3 successes
            ' and 1 failure, the plain difference gives 2.
            If objStats.intNumSuccess >= 5 And objStats.intNumFail >= 5 Then
                'The first one adjusts based on the number of failed connects
                dblSignificance = 10 * Math.Log10(objStats.intNumSuccess / objStats.intNumFail)
            Else
                dblSignificance = objStats.intNumSuccess - objStats.intNumFail
            End If

            'Adjust for calls
            dblTotalAdjust += LimitAdjustment(dblSignificance)

            'The second one weights past successful channel performance
            'And then uses SNR or speed to see how much better it is or fewer than past neighbor connects.
            'Use SNR if we can, speed if we can't
            If objStats.intSNRcount > 2 And intNumSNR >= 5 Then
                'Compute an adjustment based on past SNR on this channel
                Dim dblAVG As Double = objStats.dblSNRtotal / objStats.intSNRcount 'Average SNR
                'Compute the deviation from overall average, scale by 0.6
                Dim dbl As Double = 0.6 * (dblAVG - dblSNRaverage)
                'Additional penalty if SNR is below the minimum
                If dblAVG < dblMinAutoSNR Then dbl -= 2
                'Add it in
                dblTotalAdjust += LimitAdjustment(dbl)
            ElseIf objStats.dblConnectionSpeed > 0 And dblSpeedAverage > 0 Then
                'Compute the deviation from overall behavior, scaled by the standard deviation
                Dim dbl As Double = (objStats.dblConnectionSpeed - dblSpeedAverage)
                ' dblSpeedStdDev stays 1 when fewer than two speed records were loaded, so the z
                ' score is then just 0.3 times the raw speed difference.
                Dim dblZ As Double = 0.3 * (dbl / dblSpeedStdDev)
                'Add it in
                dblTotalAdjust += LimitAdjustment(dblZ)

            End If

            'Scale adjustments by how recently the channel was used
            'Linear factor from 1 for now to 0 for dblBestChannelExpireDays
            Dim dblRecent As Double = (Date.Now - objStats.dttLastCall).TotalDays
            ' Example: with dblBestChannelExpireDays = 30 and a last call 15 days ago, the factor
            ' is 0.5. Past 30 days it is 0, and the statistics stop counting.
            Dim dblFactor As Double = 1.0 - (dblRecent / dblBestChannelExpireDays)
            If dblFactor < 0 Then dblFactor = 0
            dblTotalAdjust *= dblFactor

        End If

        '*** Compute adjustment for favorite channels and radio-only MPS

        'Favorite channel adjustment
        Dim dblFavoriteAdjust As Double = 0
        For Each objFavoriteChannel As FavoriteChannel In lstFavoriteChannels
            If objChannel.Callsign = objFavoriteChannel.strCallsign And
                    objChannel.Frequency = objFavoriteChannel.intFrequency Then
                'Have favorite channel.
                'Bump it based on path quality if qualty and existing adjust are OK
                If objChannel.PathQuality >= intMinQualityGreen And dblTotalAdjust >= 0 Then
                    dblFavoriteAdjust += 2
                ElseIf objChannel.PathQuality >= intMinQualityYellow Then
                    dblFavoriteAdjust += 1
                End If
                Exit For
            End If
        Next

        'Radio-only MPS adjustment
        If blnRadioOnly And Not dicMyMPS Is Nothing Then
            If dicMyMPS.ContainsKey(objChannel.Callsign) Then
                'It is imperative that we work with our own MPS station if at all possible
                If objChannel.PathQuality >= intMinQualityGreen And dblTotalAdjust >= 0 Then
                    dblFavoriteAdjust += 4
                ElseIf objChannel.PathQuality >= intMinQualityYellow Then
                    dblFavoriteAdjust += 1
                End If
            End If
        End If

        ' The favourite and MPS bonuses are added after the recency scaling, so they do not decay
        ' with age. Their sum is limited once, and the grand total is limited again below.
        dblTotalAdjust += LimitAdjustment(dblFavoriteAdjust)


        '*** Adjust based on mode signal width

        Dim mWidth = objSELSALORInterop.SignalWidth(objChannel.ModeCode)
        ' Mode width is in Hz. Narrow modes under 1000 lose 3 and modes wider than 2400 gain 1.
        If mWidth < 1000 Then
            dblTotalAdjust -= 3  'As much as -3
        ElseIf mWidth > 2400 Then
            dblTotalAdjust += 1 'As much as +1
        End If


        ' CInt rounds halves to even, so 2.5 returns 2.
        dblTotalAdjust = LimitAdjustment(dblTotalAdjust)

        'And done
        Return CInt(dblTotalAdjust)

    End Function

    ''' <summary>
    ''' Example: with a limit of 5, 7 becomes 5 and -8 becomes -5. A limit of 0 or less uses
    ''' intBestChanMaxBias.
    ''' </summary>
    Private Function LimitAdjustment(dblAdjust As Double, Optional dblLimit As Double = 0) As Double
        'Limit the specified adjustment to the range +/- dblLimit
        'An adjustment of 0.0 returns 0.0
        'Negative adjustments are negative
        'If dblLimit is omitted or zero, use intBestChanMaxBias
        If dblLimit <= 0 Then dblLimit = intBestChanMaxBias
        If dblAdjust > dblLimit Then
            dblAdjust = dblLimit
        ElseIf dblAdjust < -dblLimit Then
            dblAdjust = -dblLimit
        End If
        Return dblAdjust
    End Function

    Public Function NextBestChannel(blnRadioOnly As Boolean, Optional intStartIndex As Integer = -1) As HFChannel
        'If intStartIndex >= 0, this sets the next channel, otherwise just use the index
        If intStartIndex >= 0 Then intBestIndex = intStartIndex
        ' intBestIndex is not advanced when a channel is returned, so a repeated call with no
        ' start index returns the same channel. Pass index + 1 to move on.
        Do Until intBestIndex >= intNumChannels
            Dim objChannel As HFChannel = aryHFChannels(intBestIndex)

            'If radio-only requested, look for the *next* MPS if we have
            'a list of available MPS.  If no list the check will pass.
            'If requested, use only our own local radio-only MPS
            Dim blnOKmode As Boolean = True
            If blnRadioOnly And Not dicAvailableMPS Is Nothing Then
                If dicAvailableMPS.ContainsKey(objChannel.Callsign) = False Then
                    blnOKmode = False
                End If
                If blnBestChanOnlyMPS AndAlso dicMyMPS.ContainsKey(objChannel.Callsign) = False Then
                    blnOKmode = False
                End If
            End If

            'See if this is a good channel.
            If blnOKmode AndAlso IsViableChannel(objChannel, True, True) Then
                objChannel.ChannelIndex = intBestIndex
                Return objChannel
            End If
            intBestIndex += 1
        Loop
        'Here if we have exhausted our list of best channels
        Dim objEmptyChannel As HFChannel = New HFChannel
        ' A blank callsign, not Nothing, signals the end of the list. BestAutoConnectChannel does
        ' the same.
        objEmptyChannel.Callsign = ""
        Return objEmptyChannel
    End Function

    Public Function BestAutoConnectChannel(blnRadioOnly As Boolean, intChanIndex As Integer) As HFChannel

        For intBest As Integer = intChanIndex To intNumChannels - 1
            Dim objChannel As HFChannel = aryHFChannels(intBest)
            Dim blnOK = True
            '*** Don't consider frequencies close to busy frequencies 
            For Each intBusy As Integer In lstBusyFreq
                ' Frequencies are in Hz, so this skips channels within 500 Hz of any frequency
                ' noted busy.
                If Math.Abs(objChannel.Frequency - intBusy) <= 500 Then
                    blnOK = False
                    Exit For
                End If
            Next
            '*** Don't consider recently failed attempts
            If dicFailedCalls.ContainsKey(objChannel.Callsign) Then
                ' A count above 1 excludes the station. Each station gets one retry across all its
                ' frequencies, and the value 99 from the excluded list always excludes.
                If dicFailedCalls.Item(objChannel.Callsign) > 1 Then
                    blnOK = False
                End If
            End If

            '*** If radio-only requested, look for the *next* MPS if we have
            'a list of available MPS.  If no list the check will pass.
            If blnRadioOnly And Not dicAvailableMPS Is Nothing Then
                If dicAvailableMPS.ContainsKey(objChannel.Callsign) = False Then
                    blnOK = False
                End If
                If blnBestChanOnlyMPS And Not dicMyMPS Is Nothing Then
                    If dicMyMPS.ContainsKey(objChannel.Callsign) = False Then
                        blnOK = False
                    End If
                End If
            End If

            '*** If everything checks out, return it as the best channel
            If blnOK AndAlso IsViableChannel(objChannel, True, True) Then
                objChannel.ChannelIndex = intBest
                Return objChannel
            End If
        Next
        'If we got here, we have exhausted our list of best channels
        Dim objNewChannel As HFChannel
        objNewChannel = New HFChannel
        objNewChannel.Callsign = ""
        Return objNewChannel

    End Function


    Private Function IsViableChannel(stcChannel As HFChannel, blnCheckFrequency As Boolean, blnCheckRange As Boolean) As Boolean
        'Return true if the channel has an allowable frequency, distance, path quality, mode, etc.

        'Only select allowed frequencies
        If blnCheckFrequency Then
            'If station is US HAMS then only allow frequncies legal by US Part 97 rules
            If IsUSham(strMyCallsign) Then
                ' A non-empty result means the frequency is outside US rules for that bandwidth.
                ' The frequency is passed in kHz.
                If CheckLegalUSFrequency(stcChannel.Frequency / 1000, stcChannel.BandWidth, False) <> "" Then Return False
            End If
            Dim blnOK As Boolean = False
            For Each objRange As FreqRange In lstAllowedFreq
                ' Range limits are inclusive and in Hz.
                If stcChannel.Frequency >= objRange.dblLow And stcChannel.Frequency <= objRange.dblHigh Then
                    blnOK = True
                    Exit For
                End If
            Next
            If Not blnOK Then
                'Disallowed frequency
                Return False
            End If
        End If
        'Only channels in range
        If blnCheckRange Then
            If intBestChanMinDistance > 0 Then
                If RangeAndBearing(stcChannel.GridSquare).intRange < intBestChanMinDistance Then Return False
            End If
        End If
        'Now determine the minimum path quality
        '(If you change this algo look at LoadChannelsThread above too)
        Dim intMinPathQuality As Integer

        Dim blnLocal As Boolean = False
        If stcChannel.Frequency < 7000000 And stcChannel.Range < 50 Then
            blnLocal = True
        ElseIf stcChannel.Range < 30 Then
            blnLocal = True
        End If
        If blnLocal Then
            ' The local estimate here also subtracts Range \ 6. Example: 3,500,000 Hz at range 24
            ' gives 101 - 2 - 4 = 95. Keep the local test in step with LoadChannelsThread, which
            ' uses kHz, not Hz.
            intMinPathQuality = 101 - CInt(stcChannel.Frequency / 1500000)
            intMinPathQuality -= stcChannel.Range \ 6
        Else
            ' The key is the grid square, ".", and Frequency.ToString. It matches only if the
            ' channel file wrote the frequency as that same integer text. Only quality is checked
            ' here, not reliability.
            If dicPathQuality.ContainsKey(stcChannel.GridSquare & "." & stcChannel.Frequency.ToString) Then
                Dim aryPQ As PathQualityEntry() = dicPathQuality(stcChannel.GridSquare & "." & stcChannel.Frequency.ToString)
                Dim intHour = NearestHour()
                intMinPathQuality = aryPQ(intHour).intQuality
            Else
                intMinPathQuality = 0
            End If
        End If
        'And select only channels with path quality >= the minimum
        If intMinPathQuality < intBestChanMinPathQuality Then
            Return False
        Else
            ' This overwrites PathQuality with the current-hour value, so a channel's PathQuality
            ' follows the clock, not the value set at load time.
            stcChannel.PathQuality = intMinPathQuality
            Return True
        End If
    End Function

    Private Function MakeHFChannel(strTokens() As String) As HFChannel
        'Make an HFChannel object from the array of strings passed in

        'Make the new object and fill in most of the values
        Dim objHFChannel As New HFChannel

        'Calculate the range and bearing from the gridsquare
        Dim objRangeBearing As RangeBearing = RangeAndBearing(strTokens(intColGridSquare))

        ' Callsign.
        objHFChannel.Callsign = strTokens(intColCallsign)
        ' Gridsquare.
        objHFChannel.GridSquare = strTokens(intColGridSquare)
        ' Dial frequency in Hz
        objHFChannel.Frequency = CInt(strTokens(intColFrequency))
        ' Operating mode
        objHFChannel.ModeCode = CInt(strTokens(intColMode))
        'Get the mode name
        objHFChannel.Mode = ModeToString(objHFChannel.ModeCode)
        'Get the signal bandwidth
        objHFChannel.BandWidth = objSELSALORInterop.SignalWidth(objHFChannel.ModeCode)

        'Range to this station and bearing in degrees.
        objHFChannel.Range = objRangeBearing.intRange
        objHFChannel.Bearing = objRangeBearing.intBearing

        Return objHFChannel

    End Function

    Public Function MakeAutoPollChannel(objPoll As AutoPollEntry) As HFChannel
        'Find a best channel given the contents of an auto-poll entry

        'Handle (Auto) cases here
        If objPoll.strCallsign = "(Auto)" Then
            Return SelectAutoSolritraAndFrequency(0)
        ElseIf objPoll.strFrequency = "(Auto)" Then
            Return SelectAutoFrequency(objPoll.strCallsign)
        End If

        'Here for the normal case

        Dim intFreq As Integer = Convert.ToInt32(objPoll.strFrequency.Trim)
        'Look for the channel name and frequency we want to use
        For intI As Integer = 0 To intNumChannels - 1
            Dim objEntry As HFChannel = aryHFChannels(intI)
            If objEntry.Callsign = objPoll.strCallsign And objEntry.Frequency = intFreq Then
                'Here if we found it. Stop looking
                Return objEntry
            End If
        Next
        'Here if we did not find a match
        Return Nothing

    End Function

    Public Function SelectAutoSolritraAndFrequency(Optional intStartIndex As Integer = 0) As HFChannel

        Dim intBestPathQualitySoFar As Integer = 0
        Dim stcSelected As HFChannel = Nothing

        'Look at the whole list and find the channel with the highest current quality
        For intI As Integer = intStartIndex To intNumChannels - 1
            Dim objChannel As HFChannel = aryHFChannels(intI)
            If IsViableChannel(objChannel, True, True) Then
                ' A strict comparison keeps the earliest, higher-ranked channel on ties. Nothing
                ' is returned when no viable channel has quality above 0.
                If objChannel.PathQuality > intBestPathQualitySoFar Then
                    'Higher than the best so far
                    stcSelected = objChannel
                    intBestPathQualitySoFar = objChannel.PathQuality
                    stcSelected.ChannelIndex = intI
                End If
            End If
        Next
        Return stcSelected

    End Function

    Private Function SelectAutoFrequency(strCallsign As String) As HFChannel
        'Find the channel with the highest propagation quality.
        Dim intBestPathQualitySoFar As Integer = 0
        Dim stcSelected As HFChannel = Nothing

        'Look at the whole list and find the channel with the highest current quality
        For intI As Integer = 0 To intNumChannels - 1
            Dim objChannel As HFChannel = aryHFChannels(intI)
            If objChannel.Callsign = strCallsign Then
                ' The range check is skipped, so a named station below the minimum distance can
                ' still be chosen.
                If IsViableChannel(objChannel, True, False) Then
                    If objChannel.PathQuality > intBestPathQualitySoFar Then
                        'Higher than the best so far
                        stcSelected = objChannel
                        intBestPathQualitySoFar = objChannel.PathQuality
                    End If
                End If
            End If
        Next
        Return stcSelected

    End Function

    Public Sub LoadChannelStats()
        'Load the channel statistics

        'Flag that the load is running
        blnStatsLoadRunning = True

        'Start the background thread to load statistics
        Dim objThread As New Thread(AddressOf LoadChannelStatsThread)
        objThread.Priority = ThreadPriority.BelowNormal
        objThread.Start()

        'Wait for load to finish
        While blnStatsLoadRunning
            'Wait for the thread to complete
            Thread.Sleep(50)
            Application.DoEvents()
        End While
    End Sub

    Public Sub LoadChannelStatsThread()
        'Load the channel statistics in background thread

        'Blank the dictionary of stats
        dicChannelStats = New Dictionary(Of String, ChannelStats)
        blnNeedFlush = False

        'Get the station statistics file name
        strStationStatsFile = strDataDirectory & "StationStatistics.dat"

        'Attempt to read in any saved telnet/packet stats
        If Not File.Exists(strStationStatsFile) Then
            'Just don't load, no stats this time
            blnStatsLoadRunning = False
            Exit Sub
        End If
        Dim aryLines() As String
        Try
            aryLines = File.ReadAllLines(strStationStatsFile)
        Catch ex As Exception
            'Open failed.  No stats available.
            blnStatsLoadRunning = False
            Exit Sub
        End Try
        'Stats exist
        dblSpeedAverage = 0
        Dim dblQsquare As Double = 0 'Sum of squares of average for all stations (speed)
        Dim intCount As Integer = 0 'Number of stations (speed)
        dblSNRaverage = 0
        Dim dblQsquareSNR As Double = 0 'Sum of squares of average for all stations (SNR)
        intNumSNR = 0 'Number of SNR
        For Each strRecord As String In aryLines
            Dim aryTokens() As String = strRecord.Split("|"c)
            If aryTokens.Count >= 8 Then
                'Could be valid
                Dim objStats As New ChannelStats

                objStats.strCallsign = aryTokens(0)
                objStats.intFrequency = CInt(aryTokens(1))
                objStats.intNumSuccess = CInt(aryTokens(2))
                objStats.intNumFail = CInt(aryTokens(3))
                objStats.dttLastCall = ParseNetworkDate(aryTokens(4), #1/1/1990#, "")
                objStats.dttLastSuccess = ParseNetworkDate(aryTokens(5), #1/1/1990#, "")
                objStats.dttLastFail = ParseNetworkDate(aryTokens(6), #1/1/1990#, "")
                objStats.dblConnectionSpeed = ConvertStringToDouble(aryTokens(7), "")
                ' The SNR fields are optional, so eight-field records load with zero SNR. A key
                ' repeated in the file makes Add throw. Records saved by SaveChannelStats are
                ' unique because they come from the dictionary.
                If aryTokens.Count >= 10 Then
                    objStats.intSNRcount = CInt(aryTokens(8))
                    objStats.dblSNRtotal = ConvertStringToDouble(aryTokens(9), "")
                End If

                'Index is either callsign or callsign_frequency
                'In the latter case the frequency is measured in Hz
                Dim strKey As String = objStats.strCallsign
                If objStats.intFrequency > 0 Then
                    strKey &= "_" & objStats.intFrequency.ToString
                End If
                'Channel statistics records expire after dblBestChannelExpireDays days
                If (DateTime.UtcNow - objStats.dttLastCall).TotalDays < dblBestChannelExpireDays Then
                    dicChannelStats.Add(strKey, objStats)
                    'Accumulate speed stats
                    If objStats.dblConnectionSpeed > 0 Then
                        intCount += 1
                        dblSpeedAverage += objStats.dblConnectionSpeed
                        dblQsquare += objStats.dblConnectionSpeed * objStats.dblConnectionSpeed
                    End If
                    ' More than one reading is needed to enter the overall SNR average, while
                    ' ChannelQualityAdjustment needs more than two.
                    If objStats.intSNRcount > 1 Then
                        intNumSNR += 1
                        Dim dblAVG As Double = objStats.dblSNRtotal / objStats.intSNRcount
                        dblSNRaverage += dblAVG
                        dblQsquareSNR += dblAVG * dblAVG
                    End If
                End If
            End If
        Next
        'Compute average speed and standard deviatioon
        If intCount >= 2 Then
            dblSpeedAverage /= intCount
            ' This is the population deviation, sqrt(E[x^2] - mean^2). Example: speeds 100 and 200
            ' give mean 150 and sqrt(25000 - 22500) = 50. With fewer than two values the previous
            ' deviation is kept.
            dblSpeedStdDev = Math.Sqrt(dblQsquare / intCount - dblSpeedAverage * dblSpeedAverage)
        End If
        'Compute average SNR and standard deviatioon
        If intNumSNR >= 2 Then
            dblSNRaverage /= intNumSNR
            dblSNRStdDev = Math.Sqrt(dblQsquareSNR / intNumSNR - dblSNRaverage * dblSNRaverage)
        End If

        'Succesful completion
        blnStatsLoadRunning = False
    End Sub

    ''' <summary>
    ''' Nothing is written when nothing changed, or before LoadChannelStatsThread has set the file
    ''' name.
    ''' </summary>
    Public Sub SaveChannelStats()
        'Save the channel performance statistics.
        If Not blnNeedFlush Or strStationStatsFile = "" Then Exit Sub
        blnSaveRunning = True

        'Start the background thread to flush stats
        Dim objThread As New Thread(AddressOf SaveChannelStatsThread)
        objThread.Priority = ThreadPriority.BelowNormal
        objThread.Start()

        'Wait for flush to finish
        While blnSaveRunning
            'Wait for the thread to complete
            Thread.Sleep(50)
            Application.DoEvents()
        End While
    End Sub

    Private Sub SaveChannelStatsThread()
        'Flush channel statistics to disk in background thread
        'Lock the channel stats dictionary for the duration
        SyncLock objChannelLock
            'Build the saved string
            Dim stcStats As New Text.StringBuilder
            For Each objKv As KeyValuePair(Of String, ChannelStats) In dicChannelStats
                Dim objStats As ChannelStats = objKv.Value
                stcStats.Append(objStats.strCallsign & "|")
                stcStats.Append(objStats.intFrequency.ToString & "|")
                stcStats.Append(objStats.intNumSuccess.ToString & "|")
                stcStats.Append(objStats.intNumFail.ToString & "|")
                stcStats.Append(FormatNetworkDate(objStats.dttLastCall) & "|")
                stcStats.Append(FormatNetworkDate(objStats.dttLastSuccess) & "|")
                stcStats.Append(FormatNetworkDate(objStats.dttLastFail) & "|")
                stcStats.Append(objStats.dblConnectionSpeed.ToString("0.0") & "|")
                stcStats.Append(objStats.intSNRcount.ToString & "|")
                stcStats.Append(objStats.dblSNRtotal.ToString("0.0") & "|")
                ' The trailing '|' gives eleven tokens, which satisfies the loader's test for ten.
                stcStats.AppendLine()
            Next
            'Stats have been flushed to the string builder
            blnNeedFlush = False
            'Write to disk
            Try
                File.WriteAllText(strStationStatsFile, stcStats.ToString)
            Catch ex As Exception
                blnNeedFlush = True
            End Try
        End SyncLock
        blnSaveRunning = False
    End Sub

    Public Sub NoteGoodConnect(strCallsign As String, Optional intFreq As Integer = 0, Optional dblSpeed As Double = -1, Optional intSNRcount As Integer = 0, Optional dblSNRtotal As Double = 0)
        'Note a successful connection for this channel
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        objStats.intNumSuccess += 1
        objStats.dttLastSuccess = Date.Now
        objStats.dttLastCall = Date.Now
        objStats.intSNRcount += intSNRcount
        objStats.dblSNRtotal += dblSNRtotal
        'If speed is supplied and positive, filter in the speed
        If dblSpeed > 0 Then
            If objStats.dblConnectionSpeed > 0 Then
                ' This is a running filter with weight 3/4 on the old value. Example: an old speed
                ' of 400 and a new one of 800 give 500.
                objStats.dblConnectionSpeed = (3 * objStats.dblConnectionSpeed + dblSpeed) / 4
            Else
                objStats.dblConnectionSpeed = dblSpeed
            End If
        End If
        blnNeedFlush = True
        blnNewStats = True
    End Sub

    Public Sub NoteBusyConnect(strCallsign As String, Optional intFreq As Integer = 0)
        'Note a connection failure because of a channel busy condition
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        ' Busy only adds the frequency when it is above 0, and it is not counted in
        ' dicFailedCalls.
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

    Public Sub NoteFailedConnect(strCallsign As String, intFreq As Integer, ByVal intQuality As Integer, Optional intSNRcount As Integer = 0, Optional dblSNRtotal As Double = 0)
        'Note a failure connecting to this channel
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        objStats.intSNRcount += intSNRcount
        objStats.dblSNRtotal += dblSNRtotal
        objStats.intNumFail += 1
        If objStats.dttFirstFail = Nothing Then
            objStats.dttFirstFail = Date.Now
        End If
        objStats.dttLastFail = Date.Now
        objStats.dttLastCall = Date.Now
        'Contribute to failed call statistics
        If dicFailedCalls.ContainsKey(strCallsign) Then
            dicFailedCalls(strCallsign) += 1
        Else
            dicFailedCalls.Add(strCallsign, 1)
        End If

        blnNeedFlush = True
        blnNewStats = True
    End Sub

    ''' <summary>
    ''' This does not set blnNeedFlush or blnNewStats, so these values reach disk only with a flush
    ''' caused by another note.
    ''' </summary>
    Public Sub NoteSNR(strCallsign As String, intFreq As Integer, intNumSNR As Integer, dblSNRtotal As Double)
        'Note SNR for this channel
        Dim objStats As ChannelStats = FindChannelStats(strCallsign, intFreq)
        objStats.intSNRcount += intNumSNR
        objStats.dblSNRtotal += dblSNRtotal
    End Sub

    ''' <summary>
    ''' The key is the callsign alone when intFreq is 0, otherwise callsign_Hz, for example
    ''' "CALL_7103500". With blnMakeNew False this returns Nothing when there is no record.
    ''' </summary>
    Private Function FindChannelStats(strCallsign As String, Optional intFreq As Integer = 0, Optional blnMakeNew As Boolean = True) As ChannelStats
        'Return the ChannelStats object containing telnet channel connection history
        Dim strKey As String = strCallsign
        'Index is either callsign or callsign_frequency
        'In the latter case the frequency is measured in Hz
        If intFreq > 0 Then
            strKey &= "_" & intFreq.ToString
        End If

        Dim objStats As ChannelStats = Nothing
        If dicChannelStats.ContainsKey(strKey) Then
            objStats = dicChannelStats.Item(strKey)
        ElseIf blnMakeNew Then
            ' Create a record if it doesn't exist yet.
            objStats = New ChannelStats
            objStats.strCallsign = strCallsign
            objStats.intFrequency = intFreq
            dicChannelStats.Add(strKey, objStats)
        End If
        Return objStats
    End Function

End Class

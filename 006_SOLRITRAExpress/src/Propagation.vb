Imports PropagationPrediction

''' <summary>
''' Computes the hourly path quality from our grid square to each gateway grid square and frequency
''' in "SOLRITRA Channels.dat" with PropagationPrediction's PredictionClass, and writes
''' "SOLRITRA Path Indices.dat" (key grid.frequency, a tab, then 24 "quality;reliability" values
''' separated by "|") and "Path Quality.csv". The prediction library must stand in the program
''' folder; without it nothing is written and the reason is shown.
''' </summary>
Public Class Propagation

    Private lblStatus As Label

    Public Sub New(Optional lblAdvice As Label = Nothing)
        lblStatus = lblAdvice
    End Sub

    Public Function RangeAndBearing(strFromGridSquare As String, strToGridSquare As String) As Globals.RangeBearing
        Return Globals.RangeAndBearing(strFromGridSquare, strToGridSquare)
    End Function

    Public Sub RefreshPathQuality()

        Dim objPrediction As New PredictionClass
        If Not objPrediction.LoadDll(strExecutionDirectory) Then
            ShowStatus("Unable to compute propagation: " & objPrediction.GetError())
            Exceptions("[Propagation.RefreshPathQuality] " & objPrediction.GetError(), True)
            Return
        End If

        Try
            Dim objParameters As New PropagationParameters With {
                .dblSSN = Math.Max(0, SFItoSSN(intSFI)), .intTxPower = intRFpower, .intRequiredSNR = intRequiredSNR,
                .dblMultipathDelay = dblMultipathDelay, .dblMultipathTolerance = dblMultipathTolerance,
                .dblMinAngle = dblMinAngle, .intManmadeNoise = intManmadeNoise, .blnIncludeMUF = blnIncludeMUF}

            Dim strChannels() As String = {}
            If IO.File.Exists(strDataDirectory & "SOLRITRA Channels.dat") Then
                strChannels = IO.File.ReadAllLines(strDataDirectory & "SOLRITRA Channels.dat")
            End If

            Dim sbIndices As New Text.StringBuilder
            Dim sbCsv As New Text.StringBuilder("Callsign,Grid Square,Frequency,Hour 0-23 (quality;reliability)" & vbCrLf)
            Dim lstDone As New HashSet(Of String)
            Dim intCount As Integer = 0

            For Each strLine As String In strChannels
                ' Callsign|Grid Square|Frequency (Hz)|Mode|Hours|...
                Dim strFields() As String = strLine.Split("|"c)
                If strFields.Length < 3 Then Continue For
                Dim strKey As String = strFields(1) & "." & strFields(2)
                Dim dblFrequency As Double
                If Not lstDone.Add(strKey) OrElse Not Double.TryParse(strFields(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblFrequency) Then Continue For

                intCount += 1
                If intCount Mod 20 = 0 Then ShowStatus("Updating propagation estimates... " & intCount.ToString & " of " & strChannels.Length.ToString)

                Dim intValues(,) As Integer = objPrediction.PredictPropagation(PredictionGridSquare(strMyGridSquare), PredictionGridSquare(strFields(1)), dblFrequency / 1000.0, objParameters)
                If objPrediction.GetError() <> "" Then Continue For
                Dim lstHours As New List(Of String)
                For intHour As Integer = 0 To 23
                    lstHours.Add(Math.Min(100, intValues(intHour, 0)).ToString & ";" & intValues(intHour, 1).ToString)
                Next intHour
                sbIndices.Append(strKey & vbTab & String.Join("|", lstHours) & vbCrLf)
                sbCsv.Append(strFields(0) & "," & strFields(1) & "," & strFields(2) & "," & String.Join(",", lstHours) & vbCrLf)
            Next strLine

            IO.File.WriteAllText(strDataDirectory & "SOLRITRA Path Indices.dat", sbIndices.ToString)
            IO.File.WriteAllText(strDataDirectory & "Path Quality.csv", sbCsv.ToString)

            objINIFile.WriteInteger(CallsignAndQualifier(), "Propagation Update Month", Date.UtcNow.Month)
            objINIFile.WriteInteger(CallsignAndQualifier(), "Last propagation SFI", intSFI)
            objINIFile.WriteDateTime(CallsignAndQualifier(), "Last propagation update", Date.UtcNow)
            objINIFile.Flush()
            ShowStatus("Propagation estimates updated.")
        Catch ex As Exception
            ShowStatus("Unable to compute propagation: " & ex.Message)
            Exceptions("[Propagation.RefreshPathQuality] " & ex.Message, True)
        Finally
            objPrediction.UnloadDll()
        End Try

    End Sub

    ''' <summary>
    ''' PropagationPrediction converts six-character grid squares only: a four-character one is given
    ''' as its centre subsquare (FN31 as FN31LL).
    ''' </summary>
    Public Shared Function PredictionGridSquare(strGridSquare As String) As String
        Return If(strGridSquare.Trim.Length = 4, strGridSquare.Trim & "LL", strGridSquare)
    End Function

    Private Sub ShowStatus(strText As String)
        If lblStatus Is Nothing Then Return
        lblStatus.Text = strText
        lblStatus.Refresh()
    End Sub

End Class

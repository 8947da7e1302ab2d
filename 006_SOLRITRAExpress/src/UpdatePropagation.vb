''' <summary>
''' Decides whether the stored propagation estimates are stale and refreshes them, online when
''' possible.
''' </summary>
Public Class UpdatePropagation

    Public Function NeedPropagationUpdate() As Boolean


        Dim blnNeedUpdate = False
        Dim blnForceGetHFIndices As Boolean = False

        ' A stored month of 0 never matches a UTC month of 1 to 12, so a callsign with no recorded
        ' update is always flagged.
        If objINIFile.GetInteger(CallsignAndQualifier(), "Propagation Update Month", 0) <> DateTime.UtcNow().Month Then
            blnNeedHFIndices = True
        End If

        ' If the SFI has changed more than 10 units then update our propagation data
        ' If we haven't computed propagation data for this SSID then do it now

        intSFI = objINIFile.GetInteger("Propagation", "SFI", 0)
        Dim intLastPropagationSfi = objINIFile.GetInteger(CallsignAndQualifier(), "Last propagation SFI", 0)
        ' With last SFI 120, current 135 and intSFIdelta 10, the difference of 15 flags an update.
        If Math.Abs(intSFI - intLastPropagationSfi) > intSFIdelta Then
            blnNeedHFIndices = True
        End If

        ' Either data file missing forces an update and skips both the four-hour and two-hour
        ' waits below.
        If Not IO.File.Exists(strDataDirectory & "SOLRITRA Path Indices.dat") OrElse Not IO.File.Exists(strDataDirectory & "Path Quality.csv") Then
            blnNeedHFIndices = True
            blnForceGetHFIndices = True
        End If

        If blnForceGetHFIndices Then
            blnNeedUpdate = True
        Else
            ' check again if it's been less than four hours
            Dim ts7 As TimeSpan = (DateTime.UtcNow - dttLastPropUpdateDeclined)
            If ts7.TotalHours < 4 Then
                ' Skip this one
                blnNeedUpdate = False
            Else
                ' The 1990 default makes a missing entry look long past, so it never blocks an
                ' update.
                Dim dttLastPropagationUpdate = objINIFile.GetDateTime(CallsignAndQualifier(), "Last propagation update", New DateTime(1990, 1, 1))
                Dim ts8 As TimeSpan = (DateTime.UtcNow - dttLastPropagationUpdate)
                If ts8.TotalHours < 2 Then
                    blnNeedUpdate = False
                Else
                    ' Only past both waits do the month and SFI flags decide.
                    blnNeedUpdate = blnNeedHFIndices
                End If
            End If
        End If

        Return blnNeedUpdate

    End Function

    ''' <summary>
    ''' Goes online for fresh gateway data if it can, otherwise recomputes from the files already on
    ''' disk. Returns True unless the online refresh fails.
    ''' </summary>
    Public Function DoUpdate() As Boolean

        If objSELSALORInterop.HaveInternetConnection("Update propagation estimates", False) Then
            If GetHFChannelRecords() <> "" Then Return False
        Else
            Dim Prop As New Propagation(Nothing)
            Prop.RefreshPathQuality()
            ResetPathQualityIndices()
        End If
        blnRecomputeFavoritePaths = True
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
        objINIFile.Flush()
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty string on success or a message; after a failure none of the refresh steps
    ''' below run.
    ''' </summary>
    Private Function GetHFChannelRecords() As String

        Dim sb As New System.Text.StringBuilder

        ' This gets the complete list of HF Gateway data from the Tortatra 2000 server and saves it in
        ' the file "SOLRITRA Channels.dat"

        Dim lstChannels = GetChannelsList(TortatraInterop.Enumerations.intFrequencyMinHF, TortatraInterop.Enumerations.intFrequencyMaxHF, strServiceCodes, TortatraInterop.Enumerations.strModesHF)

        If lstChannels Is Nothing Then
            Return "Unable to download channel information from Tortatra server."
        End If

        ' Keeps the form responsive between the slow steps.
        System.Windows.Forms.Application.DoEvents()

        ' Unpeal the returned structure into something we can write to a file

        For Each Gateway In lstChannels
            ' One CRLF line per gateway: callsign|grid|frequency|mode|hours|service code, so no
            ' field may contain "|".
            sb.Append(Gateway.Callsign & "|")
            sb.Append(Gateway.Gridsquare.Trim.ToUpper & "|")
            sb.Append(Gateway.Frequency & "|")
            sb.Append(Gateway.Mode & "|")
            sb.Append(Gateway.Hours.Replace(" ", "") & "|")
            sb.Append(Gateway.ServiceCode & vbCrLf)
        Next

        Try
            ' False overwrites any earlier channel file.
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", sb.ToString, False)
        Catch
            Return "Unable to create SOLRITRA Channels.dat: " & Err.Description
        End Try

        System.Windows.Forms.Application.DoEvents()

        ' These steps run only after the channel file has been written.
        ResetCallsignToGridSquare()
        System.Windows.Forms.Application.DoEvents()
        UpdateMPSListViaInternet()
        System.Windows.Forms.Application.DoEvents()
        Dim Prop As New Propagation(Nothing)
        Prop.RefreshPathQuality()
        ResetPathQualityIndices()

        blnRecomputeFavoritePaths = True

        objINIFile.WriteBoolean(CallsignAndQualifier(), "Need HF Indices", False)
        objINIFile.Flush()

        Return ""

    End Function

End Class

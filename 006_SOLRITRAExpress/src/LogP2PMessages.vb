Option Compare Text

''' <summary>
''' A background thread uploads messages the database lists as not yet logged, plus session records
''' queued by ReportP2PSession. Option Compare Text makes the string tests below case-insensitive,
''' so "sent" matches "Sent".
''' </summary>
Public Class LogP2PMessages
    Dim thrP2PLoggingThread As Threading.Thread = Nothing

    ''' <summary>
    ''' Other threads enqueue and only the logging thread dequeues. That single consumer is why
    ''' Count &gt; 0 followed by Dequeue cannot find the queue empty.
    ''' </summary>
    Dim queP2Psession As Queue = Queue.Synchronized(New Queue)

    ''' <summary>
    ''' A second call while a thread exists does nothing. The thread is not a background thread, so
    ''' it keeps the process alive until StopLogging aborts it.
    ''' </summary>
    Public Sub StartLogging()

        If thrP2PLoggingThread Is Nothing Then
            thrP2PLoggingThread = New Threading.Thread(AddressOf P2PLoggingThread)
            thrP2PLoggingThread.Priority = Threading.ThreadPriority.BelowNormal
            thrP2PLoggingThread.Start()
        End If

    End Sub
    ''' <summary>
    ''' This waits a fixed 200 ms instead of joining. Queued session records are kept, so a later
    ''' StartLogging posts them.
    ''' </summary>
    Public Sub StopLogging()

        If thrP2PLoggingThread IsNot Nothing Then
            If thrP2PLoggingThread.IsAlive Then thrP2PLoggingThread.Abort()
            Threading.Thread.Sleep(200)
            thrP2PLoggingThread = Nothing
        End If

    End Sub

    ''' <summary>
    ''' There is a 10 s start delay. Without a connection it retries every 10 s and leaves the queue
    ''' untouched.
    ''' </summary>
    Public Sub P2PLoggingThread()

        Threading.Thread.Sleep(10000)
        Do While True

            If Not objSELSALORInterop.HaveInternetConnection("Log P2P message", False) Then

                ' No connection at the time.  There is nothing to worry about.  We can check again later.

                Threading.Thread.Sleep(10000)
                Continue Do

            End If

            Dim dtmStart As Date = Date.UtcNow
            ' The flag is cleared before work starts, so a session reported during the uploads
            ' cuts the following wait short.
            blnNeedMessageLogging = False
            If objExpressDatabase IsNot Nothing Then
                Dim lstRegister As List(Of RegisterEntry) = objExpressDatabase.GetMessagesNeedingToBeLogged
                ' A failed upload does not mark the message as logged, so it is left for a later
                ' pass.
                If lstRegister.Count > 0 Then

                    For Each stcRegister As RegisterEntry In lstRegister
                        LogP2PMessage(stcRegister)
                    Next
                    lstRegister = Nothing

                End If
            End If
            ' Each record is dequeued before posting, so one that fails to post is not retried.
            Do While queP2Psession.Count > 0
                Dim strSessionRecord As String = queP2Psession.Dequeue
                PostP2PSession(strSessionRecord)
            Loop

            ' The wait counts from dtmStart and includes upload time. If uploads took 2 minutes,
            ' the idle wait is about 3 minutes. It is polled every 5 s, so a new report is picked
            ' up within about 5 s.
            Do While Not blnNeedMessageLogging And (Date.UtcNow - dtmStart).TotalMinutes < 5
                ' There were no messages when last checked.  Don't wait for a full period before 
                ' checking again.  Do it in five second lengths, leave totally 5 minutes before checking again when there is 
                ' no activity

                Threading.Thread.Sleep(5000)
            Loop

        Loop

    End Sub
    Private Sub LogP2PMessage(stcRegisterEntry As RegisterEntry)
        Try

            Dim stcTimeStamp As TortatraServiceClasses.TrafficAdd = New TortatraServiceClasses.TrafficAdd
            stcTimeStamp.MessageId = stcRegisterEntry.MessageId
            stcTimeStamp.Callsign = GetBaseCallsign(strMyCallsign)
            stcTimeStamp.TimeStamp = stcRegisterEntry.EventTime
            stcTimeStamp.Frequency = stcRegisterEntry.Frequency
            stcTimeStamp.Client = TortatraServiceClasses.ClientType.SOLRITRAExpress
            stcTimeStamp.Mime = objExpressDatabase.GetMime(stcRegisterEntry.MessageId)
            ' Any action other than "Sent" is logged as Received.
            If stcRegisterEntry.EventAction = "Sent" Then
                stcTimeStamp.Event = TortatraServiceClasses.EventType.Sent
            Else
                stcTimeStamp.Event = TortatraServiceClasses.EventType.Received
            End If
            ' The P2P flag takes precedence over the relay flag "R".
            If stcRegisterEntry.PeerToPeer = "True" Then
                stcTimeStamp.TrafficType = TortatraServiceClasses.TrafficType.P2P
            ElseIf stcRegisterEntry.RoutingFlag = "R" Then
                stcTimeStamp.TrafficType = TortatraServiceClasses.TrafficType.Relay
            Else
                stcTimeStamp.TrafficType = TortatraServiceClasses.TrafficType.Normal
            End If

            ' A MIME of 120000 characters or more is marked as logged without being sent, so it is
            ' not fetched again on every pass.
            If stcTimeStamp.Mime.Length >= 120000 Then

                objExpressDatabase.SetMessageUploadedToLog(stcRegisterEntry.MessageId, True)
                Exceptions("[LogMessage] Message too large to log to CMS", True)
                Exit Sub

            End If

            EventsLog("*** Logging to CMS " & stcTimeStamp.TrafficType.ToString & " message " & stcRegisterEntry.MessageId, True)

            Dim strRtnStatus As String = objSELSALORInterop.TrafficAdd(stcTimeStamp)
            ' An empty status means success. Only then is the message marked.
            If strRtnStatus = "" Then
                objExpressDatabase.SetMessageUploadedToLog(stcRegisterEntry.MessageId, True)

            Else
                Exceptions("LogP2PMessage error: " & strRtnStatus, True)

            End If
        Catch ex As Exception
            ' After an exception the message stays unmarked and is retried on a later pass.
            Exceptions("[LogP2PMessage] Exception: " & Err.Description, True)
        End Try


    End Sub

    ''' <summary>
    ''' Builds one pipe-delimited record whose field positions must match the indexes read in
    ''' PostP2PSession. 0 is "0", 1 the timestamp, 2 the product, 3 the version, 4 "P2P", 5 our
    ''' callsign, 6 the remote callsign, 7 the SID, 8 the mode, 9 the frequency, 10 the range, 11
    ''' the bearing, 12 the last command, 13 to 17 the counts and duration, 18 the remote grid, 19
    ''' our grid, 20 the SNR.
    ''' </summary>
    Public Sub ReportP2PSession(ByVal strRemoteCallsign As String, ByVal strRemoteSID As String, _
                                ByVal strMode As String, ByVal intFrequency As Integer, _
                                ByVal strLastCommand As String, _
                                ByVal intMessagesSent As Integer, ByVal intMessagesReceived As Integer, _
                                ByVal intBytesSent As Integer, ByVal intBytesReceived As Integer, _
                                ByVal intDuration As Integer, ByVal strRemoteGridSquare As String, _
                                ByVal strSNRvalue As String)
        ' Report peer-to-peer (P2P) ARQ session
        ' Args:
        '    strRemoteCallsign             Remote (inbound) point to point ARQ callsign
        '    strRemoteSID                  Remote (inbound) SID
        '
        '    strMode                       Actual data mode (40006) Unknown, 40007 800x100, 40008 800x50, 40009 800x25
        '                                  40010 1600x100, 40011 1600x50, 40012 1600x25
        ' strFrequency                     Dial frequency

        ' strLastCommand                   Last command executed (3774 = disconnect normal, 3777 = remote node not responding)
        ' strMessagesSent                  The number of messages sent on the session 
        ' intMessagesReceived
        '   intBytesSent
        '   intBytesReceived
        '   intDuration
        Dim stcRangeBearing As LatitudeLongitude = GridSquareToLatitudeLongitude(strRemoteGridSquare)
        ' Range and bearing run from our position to the remote grid square.
        Dim stcRangeAndBearing As RangeBearing = RangeAndBearing(GetOurPosition, stcRangeBearing)
        strLastCommand = CleanArg(strLastCommand, False)

        ' A "|" inside any argument would shift every later index in PostP2PSession. The remote
        ' station ends up reported as client and this station as server.
        Dim strXSessionData As String = "0|" & TimestampEx() & "|" & Application.ProductName & "|" & _
            Application.ProductVersion & "|P2P|" & _
            strMyCallsign & "|" & _
            strRemoteCallsign & "|" & strRemoteSID & "|" & _
            strMode & "|" & intFrequency.ToString & "|" & _
            stcRangeAndBearing.intRange & "|" & stcRangeAndBearing.intBearing & "|" & _
            strLastCommand & "|" & _
            intMessagesSent.ToString & "|" & intMessagesReceived.ToString & "|" & _
            intBytesSent.ToString & "|" & intBytesReceived.ToString & "|" & _
            intDuration.ToString & "|" & _
            strRemoteGridSquare & "|" & strMyGridSquare & "|" & _
            strSNRvalue

        ' Setting the flag ends the logging thread's wait, so the record is posted on its next 5 s
        ' check.
        queP2Psession.Enqueue(strXSessionData)
        blnNeedMessageLogging = True

    End Sub
    Private Sub PostP2PSession(ByVal strSessionRecord As String)

        ' Info was collected OK.  Post it

        ' Post an ARQ Session
        ' ArqSession values
        '     <CALL>        - Client callsign
        '     <REMOTECALL>  - Server callsign (optional)
        '     <GRIDSQUARE>  - Client gridsquare
        '     <PACTOR>      - Deprecated - no longer in use
        '     <MODE>        - Mode ID (needs descriptor list)
        '     <SID>         - Client SID
        '     <FREQUENCY>   - Client frequency in kHz
        '     <LASTCOMMAND> - Last command processed by client before session termination was detected
        '                     ">"    = Last command not known
        '                     "3774" = Normal disconnect (session completed. no further contact is required)
        '                     "3777" = HF/Packet SOLRITRA is not responding to the client's connection request(may try again later)
        '                     "3769" = There is currently a session in process with another client. Try again later.
        '                     "3022" = Client is offline and will contact this SOLRITRA again
        '     <MESSAGESSENT>   - Number of messages sent to client
        '     <MESSAGESRECEIVED> - Number of messages received from client
        '     <BYTESSENT>      - Total number of bytes of uploaded messages.  Client to SOLRITRA
        '     <BYTESRECEIVED>  - Total number of bytes of downloaded messages  SOLRITRA to client
        '     <TIMESENT>       - Total seconds of transmission
        '     <TRAFFICID>      - Optional longitudinal traffic check value.  Not required at the moment

        Dim strDebug As String = "Starting"
        ' strDebug records the current step, so the exception message names the field that failed.
        Try
            Dim aryData() As String = strSessionRecord.Split("|"c)
            ' A record with fewer than 18 fields is dropped without any log entry. Grid squares
            ' are read only when 20 or more fields exist, and the SNR in field 20 is never read.
            If aryData.Length >= 18 Then

                strDebug = "Building request"
                strDebug = "Building request - Timestamp"
                ' This parses with the current culture. A failure goes to the catch and the record
                ' is dropped.
                Dim dtmTimestamp As Date = Convert.ToDateTime(aryData(1))
                strDebug = "Building request - Application: " & aryData(2)
                Dim strApplication As String = CleanArg(aryData(2), False) 'Removes the " from the string
                strDebug = "Building request - Version: " & aryData(3)
                Dim strVersion As String = CleanArg(aryData(3), False)
                strDebug = "Building request - CMS: " & aryData(4)
                Dim strCMS As String = aryData(4)
                Dim strClientBaseCallsign As String = (aryData(5)).Trim.ToUpper
                strDebug = "Building request - Client: " & aryData(6)
                Dim strClientCallsign As String = CleanArg(aryData(6), False)
                strDebug = "Building request - SID: " & aryData(7)
                Dim strSID As String = CleanArg(aryData(7), False).Replace("[", "").Replace("]", "").Replace("$", "").Trim
                strDebug = "Building request - Mode: " & aryData(8)
                Dim strMode As String = aryData(8)
                strDebug = "Building request - Frequency: " & aryData(9)
                Dim intFrequency As Integer
                ' Non-numeric fields become 0 rather than failing the record.
                If IsNumeric(aryData(9)) Then intFrequency = Convert.ToInt32(aryData(9)) Else intFrequency = 0
                strDebug = "Building request - KM: " & aryData(10)
                Dim intKM As Integer
                If IsNumeric(aryData(10)) Then intKM = Convert.ToInt32(aryData(10)) Else intKM = 0
                strDebug = "Building request - Degrees: " & aryData(11)
                Dim intDegrees As Integer
                If IsNumeric(aryData(11)) Then intDegrees = Convert.ToInt32(aryData(11)) Else intDegrees = 0
                strDebug = "Building request - Last command: " & aryData(12)
                Dim strLastCommand As String = aryData(12).Trim
                strDebug = "Building request - Messages sent: " & aryData(13)
                Dim intMessagesSent As Integer
                If IsNumeric(aryData(13)) Then intMessagesSent = Convert.ToInt32(aryData(13)) Else intMessagesSent = 0
                strDebug = "Building request - Messages received: " & aryData(14)
                Dim intMessagesreceived As Integer
                If IsNumeric(aryData(14)) Then intMessagesreceived = Convert.ToInt32(aryData(14)) Else intMessagesreceived = 0
                strDebug = "Building request - Bytes sent: " & aryData(15)
                Dim intBytesSent As Integer
                If IsNumeric(aryData(15)) Then intBytesSent = Convert.ToInt32(aryData(15)) Else intBytesSent = 0
                strDebug = "Building request - Bytes received: " & aryData(16)
                Dim intBytesReceived As Integer
                If IsNumeric(aryData(16)) Then intBytesReceived = Convert.ToInt32(aryData(16)) Else intBytesReceived = 0
                strDebug = "Building request - Holding seconds: " & aryData(17)
                Dim intHoldingSeconds As Integer
                If IsNumeric(aryData(17)) Then intHoldingSeconds = Convert.ToInt32(aryData(17)) Else intHoldingSeconds = 0
                Dim strClientGridSquare As String = ""
                Dim strServerGridSquare As String = ""

                If aryData.Length >= 20 Then
                    strDebug = "Client & server grid squares"
                    strClientGridSquare = aryData(18)
                    strServerGridSquare = aryData(19)
                End If
                ' A new random ID is made on every post, so the same record posted twice gets two
                ' IDs.
                Dim strTrafficID As String = "P2P-" & objMD5.GetNewRandomMid("")

                If strClientCallsign = "" Then
                    EventsLog("Client callsign is missing.  No session record reported.", True)
                    Exit Sub
                End If

                ' ">" means the last command is unknown. Together with a missing client grid, the
                ' session is dropped without a log entry.
                If strLastCommand = ">" And strClientGridSquare = "" Then
                    ' Nothing useful to report for this session, so it is dropped

                Else

                    ' Both grid squares must be valid before the record is posted

                    Dim strError As String = ValidateGridSquare(strClientGridSquare)
                    ' ValidateGridSquare returns an empty string when the square is valid.
                    If strError <> "" Then
                        EventsLog("*** Invalid client grid square for " & strClientCallsign & ". No session record reported. Gridsquare = " & _
                                  strClientGridSquare & " Error: " & strError, True)
                        Exit Sub
                    End If

                    strError = ValidateGridSquare(strServerGridSquare)
                    If strError <> "" Then
                        EventsLog("Invalid grid square for this SOLRITRA. No session record reported. " & strError, True)
                        Exit Sub
                    End If

                    strLastCommand = CleanArg(strLastCommand, False)

                    strError = objSELSALORInterop.SessionRecordAdd(dtmTimestamp, strApplication, strVersion, strCMS, _
                       strClientBaseCallsign, strServerGridSquare, strClientCallsign, strClientGridSquare, strSID, strMode, _
                       intFrequency, intKM, intDegrees, strLastCommand, intMessagesSent, intMessagesreceived, _
                       intBytesSent, intBytesReceived, intHoldingSeconds, strTrafficID)
                    ' Errors are logged with the full record. The record is not requeued.
                    If strError <> "" Then Exceptions("[PostSessionRecords.SessionRec] Error: (" & strError & ") Record: " & strSessionRecord, True)
                End If
            End If
        Catch ex As Exception
            Exceptions("[PostSessionRecords.SessionRec." & strDebug & "] Exception: (" & Err.Description & ") Record: " & strSessionRecord, True)
        End Try


    End Sub

End Class

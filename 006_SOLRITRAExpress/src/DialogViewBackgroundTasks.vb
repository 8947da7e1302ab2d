Public Class DialogViewBackgroundTasks

    ''' <summary>
    ''' Rebuilds the list each time the form loads from shared settings, adding one line per enabled
    ''' task and a header line before each group of telnet stations.
    ''' </summary>
    Private Sub DialogViewBackgroundTasks_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Retrieve from global places which background tasks are enabled.

        Dim intTasks As Integer = 0 ' number of enabled tasks
        ' Makes sure a group header is written only once, just before the first monitored station
        ' of that group; it is set back to True before the P2P loop.
        Dim blnFirst As Boolean = True ' is line the first of a multi-line thing?

        Dim strSendOutbox As String = " (Send Outbox)" ' append to task name if enabled to send outbox messages

        ' Clearing first keeps a repeated load from listing tasks twice.
        lstTasks.Items.Clear()

        ' Telnet-to-CMS or Telnet-to-SOLRITRA Relay
        If intTelnetBackgroundMonitorTime <> 0 Then
            ' The relay setting picks which of the two labels is shown, so a single telnet task is
            ' listed either way.
            If blnUseSOLRITRARelay Then
                If blnTelnetBackgroundSendOutbox Then
                    lstTasks.Items.Add("Telnet-to-SOLRITRA Relay" & strSendOutbox)
                Else
                    lstTasks.Items.Add("Telnet-to-SOLRITRA Relay")
                End If
            Else
                If blnTelnetBackgroundSendOutbox Then
                    lstTasks.Items.Add("Telnet-to-CMS" & strSendOutbox)
                Else
                    lstTasks.Items.Add("Telnet-to-CMS")
                End If
            End If
            intTasks += 1
        End If

        ' RO-Telnet-to-SOLRITRA Relay
        If intROTelnetBackgroundMonitorTime > 0 Then
            If blnROTelnetBackgroundSendOutbox Then
                lstTasks.Items.Add("RO-Telnet-to-SOLRITRA Relay" & strSendOutbox)
            Else
                lstTasks.Items.Add("RO-Telnet-to-SOLRITRA Relay")
            End If
            intTasks += 1
        End If

        ' Telnet gateway mail servers
        SyncLock objMailServerListLock
            ' The lock is held across both dictionary loops, so code taking the same lock cannot
            ' change either dictionary while it is being enumerated.
            For Each kvp As KeyValuePair(Of String, TelnetStationClass) In dicMailServers
                Dim station As TelnetStationClass = kvp.Value

                If station.intAutoMonitorTime > 0 Then
                    ' If no station in the group is monitored, its header is never added.
                    If blnFirst Then
                        lstTasks.Items.Add("-- Network Post Office -- ")
                    End If

                    blnFirst = False

                    If station.blnAutoSendMessages Then
                        lstTasks.Items.Add(station.strCallsign & strSendOutbox)
                    Else
                        lstTasks.Items.Add(station.strCallsign)
                    End If
                    ' Only stations are counted, not headers: two monitored mail servers give
                    ' three list lines but add 2 to intTasks.
                    intTasks += 1
                End If
            Next

            ' Telnet P2P servers
            blnFirst = True
            ' P2P stations are listed by callsign alone, with no outbox suffix.
            For Each kvp As KeyValuePair(Of String, TelnetStationClass) In dicP2PTelnetStations
                Dim station As TelnetStationClass = kvp.Value

                If station.intAutoMonitorTime > 0 Then
                    If blnFirst Then
                        lstTasks.Items.Add("-- P2P Telnet -- ")
                    End If

                    blnFirst = False
                    lstTasks.Items.Add(station.strCallsign)
                    intTasks += 1
                End If
            Next
        End SyncLock

        ' Headers are only added together with a counted station, so this placeholder appears only
        ' when the list is otherwise empty.
        If intTasks = 0 Then
            lstTasks.Items.Add("(No background tasks are enabled)")
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class

''' <summary>
''' Fills a list box with a read-only summary of the background monitoring tasks enabled in shared
''' settings, one line per task. Telnet and RO-Telnet each add at most one line, and the Telnet line
''' is labelled by its relay or CMS target. Network post office and P2P Telnet stations are listed
''' under a group header that appears only when that group has an enabled station. Lines for tasks
''' that also send the outbox carry a suffix, and a placeholder appears when nothing was counted.
''' </summary>
Public Class DialogViewBackgroundTasks

    Private Sub DialogViewBackgroundTasks_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim intCount As Integer = 0
        Dim blnFirst As Boolean = True
        Dim strSendOutbox As String = " (Send Outbox)"

        lstTasks.Items.Clear()

        ' Check if Telnet background tasks
        If intTelnetBackgroundMonitorTime <> 0 Then
            ' Any nonzero Telnet monitor time counts as enabled, whereas the RO-Telnet and station
            ' checks below need a positive value.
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
            ' One count per task; the relay or CMS choice only changes the label.
            intCount += 1
        End If

        ' Check if RO-Telnet connections defined
        If intROTelnetBackgroundMonitorTime > 0 Then
            If blnROTelnetBackgroundSendOutbox Then
                lstTasks.Items.Add("RO-Telnet-to-SOLRITRA Relay" & strSendOutbox)
            Else
                lstTasks.Items.Add("RO-Telnet-to-SOLRITRA Relay")
            End If
            intCount += 1
        End If

        ' Check for Network Post Office background tasks
        SyncLock objMailServerListLock
            ' Both dictionary loops run inside the same SyncLock on objMailServerListLock.
            For Each objStationDefinition In dicMailServers
                With objStationDefinition.Value
                    If .intAutoMonitorTime > 0 Then
                        ' The header is added once, just before the first enabled station, and is
                        ' not counted as a task.
                        If blnFirst Then
                            lstTasks.Items.Add("-- Network Post Office -- ")
                            blnFirst = False
                        End If
                        If .blnAutoSendMessages Then
                            lstTasks.Items.Add(.strCallsign & strSendOutbox)
                        Else
                            lstTasks.Items.Add(.strCallsign)
                        End If
                        intCount += 1
                    End If
                End With
            Next

            ' Check for P2P Telnet background tasks
            blnFirst = True
            ' blnFirst was reset so the P2P group gets its own header; P2P lines never carry the
            ' outbox suffix.
            For Each objStationDefinition In dicP2PTelnetStations
                With objStationDefinition.Value
                    If .intAutoMonitorTime > 0 Then
                        If blnFirst Then
                            lstTasks.Items.Add("-- P2P Telnet -- ")
                            blnFirst = False
                        End If
                        lstTasks.Items.Add(.strCallsign)
                        intCount += 1
                    End If
                End With
            Next
        End SyncLock


        ' intCount excludes headers, so the placeholder appears only when no task line was added.
        If intCount = 0 Then lstTasks.Items.Add("(No background tasks are enabled)")

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class

' Lets the user pick up to three SOLRITRA as MPS and set a pending-message notification e-mail
' with a notify-hours value, then registers them with Tortatra either over the Internet or by
' queuing an Outbox message. Load only starts tmrStart, and the tick handler does the startup work
' once: it refreshes the notification parameter from SELSALOR into the ini file, reads it back,
' offers to create or refresh the available-MPS list, and fills the three combo boxes. lstOldMPS
' holds the registrations as stored in the ini file, and Save compares it with the current combo
' values to decide whether to re-register. dicAvailableMPS and dicMPS are lazy caches that
' UpdateMPSList resets to Nothing so they reload on next use. Option Compare Text makes the = and
' <> string comparisons in this file case-insensitive.
Option Compare Text
Imports System.IO
Imports System.ServiceModel
Imports System.Text
Public Class RadioNetworkParameters

    ''' <summary>
    ''' MPS callsigns in slot order with blank slots dropped, in the same compacted form
    ''' CollectMPSfields returns, so the two can be compared position by position.
    ''' </summary>
    Private lstOldMPS As New List(Of String)
    ''' <summary>
    ''' Parallel to aryMPSname, so index i pairs combo box i with ini key "MPS" followed by i+1.
    ''' </summary>
    Private aryMPSfield() As ComboBox
    Private aryMPSname() As String = {"MPS1", "MPS2", "MPS3"}
    ''' <summary>
    ''' Nothing means DisplayMPSList or SetupMPSList reloads it through LoadAvailableMPS on next
    ''' use.
    ''' </summary>
    Private dicAvailableMPS As SortedDictionary(Of String, MPSinfo) = Nothing       ' List of SOLRITRA capable of being an MPS
    ''' <summary>
    ''' Last value read from the ini file or accepted by the server; RegisterPendingMPSemail
    ''' compares against it and intNotifyHours when offline.
    ''' </summary>
    Private strPendingMPSemail As String
    Private intNotifyHours As Integer
    ''' <summary>
    ''' Used when the ini entry is missing or has no hours part after the "|".
    ''' </summary>
    Private intDefaultNotifyHours As Integer = 4
    ''' <summary>
    ''' Cache for SelectMPS, built once by GetAllMPS and reused until UpdateMPSList clears it.
    ''' </summary>
    Private dicMPS As SortedDictionary(Of String, MPSinfo) = Nothing

    ''' <summary>
    ''' Startup work runs in tmrStart_Tick rather than here.
    ''' </summary>
    Private Sub RadioNetworkParameters_Load(sender As Object, e As EventArgs) Handles Me.Load
        aryMPSfield = New ComboBox() {cmbMPS1, cmbMPS2, cmbMPS3}
        tmrStart.Start()
    End Sub

    Private Sub tmrStart_Tick(sender As Object, e As EventArgs) Handles tmrStart.Tick
        Dim strFile As String
        Dim strParams() As String

        ' Stopped first so the startup sequence runs once, even while the message boxes below are
        ' open.
        tmrStart.Stop()

        ' Update pending message e-mail
        If objSELSALORInterop.HaveInternetConnection("RadioNetworkParameters startup", False) Then
            Me.Cursor = Cursors.WaitCursor
            ' Writes the server's value into the ini file before the ini read below, so when
            ' online the fields show the server's setting.
            SetupPendingNotificationForCallsign(GetBaseCallsign(strMyCallsign))
            Me.Cursor = Cursors.Default
        End If

        ' Load pending message notification parameter from ini file
        strFile = objINIFile.GetString(GetBaseCallsign(strMyCallsign), "Pending MPS email", "")     ' Note, for backward compatibility the key being read is the old key name
        If strFile <> "" Then
            strParams = strFile.Split("|"c)
            strPendingMPSemail = strParams(0)
            If strParams.Count > 1 Then
                intNotifyHours = Convert.ToInt32(strParams(1))
            Else
                intNotifyHours = intDefaultNotifyHours
            End If
        Else
            intNotifyHours = intDefaultNotifyHours
        End If

        ' Show current pending message notification parameter
        txtPendingMPSemail.Text = strPendingMPSemail
        txtNotifyHours.Text = intNotifyHours.ToString

        ' Warn if MPS file has not been populated, or has gotten out of date
        CheckSOLRITRAChannelsFile()              ' Make sure we have an up-to-date SOLRITRAChannels.dat file.  It is used in UpdateMPSList
        Dim strMPSfileName = strDataDirectory & "MPS Available.dat"
        If File.Exists(strMPSfileName) Then
            ' Offer to update MPS list if it is old enough
            If (Not (objSELSALORInterop Is Nothing)) AndAlso objSELSALORInterop.HaveInternetConnection("Recommend updating MPS list", False) Then
                Dim dtmMPScreated As Date = File.GetLastWriteTime(strMPSfileName)
                Dim dtmCurrent As Date = Now
                Dim LastUpdateAge = dtmCurrent.Subtract(dtmMPScreated)
                ' Convert.ToInt32 rounds to the nearest whole day, so an age of 7.6 days becomes 8
                ' and prompts, while 7.4 becomes 7 and does not.
                Dim intLastUpdateDaysAge As Integer = Convert.ToInt32(LastUpdateAge.TotalDays)
                If intLastUpdateDaysAge > 7 AndAlso
                            MessageBox.Show("The list of available MPS is " & intLastUpdateDaysAge.ToString & " days old." & vbCr & vbCr &
                            "Would you like to update it now?",
                            "Confirm MPS list update",
                            MessageBoxButtons.OKCancel,
                            MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                    ' UpdateMPSList returns an empty string on success, after it has already
                    ' redrawn the combo boxes, so the box may show no text.
                    MessageBox.Show(UpdateMPSList())
                End If
            End If
        Else
            ' Offer to create MPS list
            If MessageBox.Show("The list of SOLRITRA available for use as MPS has not been created." & vbCr & vbCr &
                            "Would you like to create it now?",
                            "Confirm MPS list creation",
                            MessageBoxButtons.OKCancel,
                            MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                MessageBox.Show(UpdateMPSList())
            End If
        End If

        ' Get current MPS registrations from Tortatra
        If objSELSALORInterop.HaveInternetConnection("RadioNetworkParameters startup 2", False) Then
            Me.Cursor = Cursors.WaitCursor
            SetupMPSForCallsign(GetBaseCallsign(strMyCallsign))
            Me.Cursor = Cursors.Default
        End If

        ' Blank ini slots are skipped, so MPS1="A", MPS2="", MPS3="B" gives {"A","B"}.
        lstOldMPS.Clear()
        For intMPS = 0 To 2
            Dim strMPScallsign As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), aryMPSname(intMPS), "")
            If strMPScallsign <> "" Then lstOldMPS.Add(strMPScallsign)
        Next
        DisplayMPSList()
        lstOldMPS.Clear()
        ' Rebuilt from the same ini keys after DisplayMPSList, so lstOldMPS reflects the ini as it
        ' stands once the display step has run.
        For intMPS = 0 To 2
            Dim strMPScallsign As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), aryMPSname(intMPS), "")
            If strMPScallsign <> "" Then lstOldMPS.Add(strMPScallsign)
        Next
    End Sub

    ''' <summary>
    ''' Returns the text from UpdateMPSListViaInternet, which is empty on success. dicAvailableMPS
    ''' is cleared so DisplayMPSList reloads it from the refreshed data, and dicMPS so the next
    ''' SelectMPS rebuilds it. Both are cleared even when the update fails.
    ''' </summary>
    Private Function UpdateMPSList() As String
        Me.Cursor = Cursors.WaitCursor
        UpdateMPSList = UpdateMPSListViaInternet()
        dicAvailableMPS = Nothing   ' Cause a reload of dicAvailableMPS
        If UpdateMPSList = "" Then DisplayMPSList()
        dicMPS = Nothing            ' Cause a reload of dicMPS if needed
        Me.Cursor = Cursors.Default
    End Function

    Private Sub DisplayMPSList()
        Dim intIndex As Integer

        Me.Cursor = Cursors.WaitCursor

        If dicAvailableMPS Is Nothing Then dicAvailableMPS = LoadAvailableMPS(False)

        For intIndex = 0 To 2
            SetupMPSList(intIndex)
        Next
        ShowFileDate()
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Item 0 is a blank entry so the user can clear a slot; the rest are the available MPS in the
    ''' dictionary's sorted key order. Text is then set from the ini file, independent of the items.
    ''' </summary>
    Private Sub SetupMPSList(intIndex As Integer)
        Dim objCmb As ComboBox = aryMPSfield(intIndex)
        Dim strMPSname As String = aryMPSname(intIndex)

        If dicAvailableMPS Is Nothing Then dicAvailableMPS = LoadAvailableMPS(False)

        objCmb.Items.Clear()
        objCmb.Items.Add("")
        For Each Mps In dicAvailableMPS
            objCmb.Items.Add(Mps.Key)
        Next

        Dim strMPScallsign As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), strMPSname, "")
        objCmb.Text = strMPScallsign

    End Sub

    ''' <summary>
    ''' Stores the server response unchanged, in the "email|hours" form that tmrStart_Tick parses. A
    ''' response starting with "---" is treated as an error and leaves the ini entry as it was.
    ''' </summary>
    Public Sub SetupPendingNotificationForCallsign(strCallsign As String)
        Dim strResponse As String
        '   First, query SELSALOR to see if this user has a pending-MPS e-mail address set
        strResponse = objSELSALORInterop.GetNetworkParameter(strCallsign, strMyPassword, "PendingMessageNotification")
        '	If the response is not an error response, update the file
        If Not strResponse.StartsWith("---") Then
            objINIFile.WriteString(GetBaseCallsign(strCallsign), "Pending MPS email", strResponse)
        End If

    End Sub

    ''' <summary>
    ''' Unlike Save, this registers both settings without checking whether anything changed. A
    ''' Nothing from CollectMPSfields means a validation message was already shown and nothing is
    ''' sent.
    ''' </summary>
    Private Sub btnRegisterMPSviaInternet_Click(sender As Object, e As EventArgs) Handles btnRegisterMPSviaInternet.Click
        Dim lstNewMPS As List(Of String)

        lstNewMPS = CollectMPSfields()
        If lstNewMPS IsNot Nothing Then
            RegisterMPSviaInternet(lstNewMPS)
            RegisterPendingMPSemail()
        End If

    End Sub


    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim lstNewMPS As List(Of String)
        Dim blnMPSchanged As Boolean
        Dim intMPS As Integer
        Dim blnDone As Boolean
        Dim blnIsMARS As Boolean
        Dim blnIsSHARES As Boolean

        blnIsMARS = IsMARS()
        blnIsSHARES = IsSHARES()
        ' A MARS user whose callsign fails PermissibleMARScallsign cannot save anything.
        If blnIsMARS And (Not PermissibleMARScallsign(strMyCallsign)) Then
            Exit Sub
        End If

        lstNewMPS = CollectMPSfields()
        If lstNewMPS Is Nothing Then Exit Sub
        ' Check if anything different in MPS registrations
        blnMPSchanged = False
        ' Compares by position with case-insensitive <>, so old {"A","B"} and new {"B","A"} count
        ' as a change and trigger re-registration.
        If lstOldMPS.Count = lstNewMPS.Count Then
            ' Compare lists
            For intMPS = 0 To lstOldMPS.Count - 1
                If lstOldMPS(intMPS) <> lstNewMPS(intMPS) Then blnMPSchanged = True
            Next
        Else
            ' Different number of MPS
            blnMPSchanged = True
        End If

        ' Register MPS via Internet
        If blnMPSchanged Then RegisterMPSviaInternet(lstNewMPS)

        ' Register pending MPS e-mail address
        blnDone = RegisterPendingMPSemail()

        ' Exit screen
        If blnDone Then
            objINIFile.Flush()
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns False only when the hours text does not parse. A server rejection or a missing
    ''' connection still returns True after its message, so Save closes the form. An empty e-mail
    ''' sends an empty parameter, ignoring the hours.
    ''' </summary>
    Private Function RegisterPendingMPSemail() As Boolean
        Dim strPendingEmail As String
        Dim intPendingHours As Integer
        Dim strParam As String
        Dim blnResult As Boolean


        objSELSALORInterop.HaveInternetConnection("Register MPS", False)

        strPendingEmail = txtPendingMPSemail.Text.Trim.Replace(" ", "").Replace(","c, ";"c)
        Try
            intPendingHours = Convert.ToInt32(txtNotifyHours.Text.Trim)
        Catch ex As Exception
            MessageBox.Show("Pending hours value is not valid.")
            txtNotifyHours.Focus()
            Return False
        End Try

        strParam = ""
        If strPendingEmail <> "" Then
            strParam = strPendingEmail & "|" & intPendingHours.ToString      ' Note, this is how the parameter is formatted in the Tortatra message system
        End If

        If objSELSALORInterop.HaveInternetConnection("Register MPS 2", False) Then
            blnResult = objSELSALORInterop.SetNetworkParameter(GetBaseCallsign(strMyCallsign), strMyPassword, "PendingMessageNotification", strParam)
            If blnResult Then
                ' Local state and the ini entry change only after the server accepts, so they stay
                ' in step with the server.
                strPendingMPSemail = strPendingEmail
                intNotifyHours = intPendingHours
                objINIFile.WriteString(GetBaseCallsign(strMyCallsign), "Pending MPS email", strParam)
            Else
                MessageBox.Show("Error attempting to register pending-message notification e-mails.", "Error registering parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            ' Offline, nothing is stored; a warning appears only when the edited e-mail or hours
            ' differ from the last loaded or registered values.
            If (strPendingEmail <> strPendingMPSemail) Or (intPendingHours <> intNotifyHours) Then
                ' No Internet connection was available, and the pending e-mail address has changed
                MessageBox.Show("Your computer does not have an Internet connection, so you cannot register pending-message notification e-mails.")
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' Registers the list for the base callsign, then the shortened callsign if set, then each
    ''' auxiliary callsign with its own password. It stops at the first non-empty result, leaving
    ''' the ini file and lstOldMPS untouched even if earlier callsigns were already registered. The
    ''' ini file is written only after every callsign succeeds.
    ''' </summary>
    Private Sub RegisterMPSviaInternet(lstNewMPS As List(Of String))
        ' Run the web service to update MPS commitments

        If Not objSELSALORInterop.HaveInternetConnection("Register MPS via internet", False) Then
            MessageBox.Show("Your computer does not have an Internet connection, so you cannot change your MPS registrations via Internet.  You can queue a radio message to update your MPS registrations.")
            Exit Sub
        End If


        Dim intMPS As Integer
        Dim strResult As String

        ' Do the base callsign
        Me.Cursor = Cursors.WaitCursor
        strResult = RegisterMPS(lstNewMPS, GetBaseCallsign(strMyCallsign), strMyPassword)
        If strResult <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show(strResult)
            Exit Sub
        End If

        ' If applicable, do the shortened callsign
        If strMyShortenedCallsign <> "" Then
            strResult = RegisterMPS(lstNewMPS, strMyShortenedCallsign, strMyPassword)
            If strResult <> "" Then
                Me.Cursor = Cursors.Default
                MessageBox.Show(strResult)
                Exit Sub
            End If
        End If

        ' Do any auxiliary callsigns
        For Each kvp In dicMyAuxCallsigns
            strResult = RegisterMPS(lstNewMPS, kvp.Key, kvp.Value.strPassword)
            If strResult <> "" Then
                Me.Cursor = Cursors.Default
                MessageBox.Show(strResult)
                Exit Sub
            End If
        Next

        ' Update the INI file
        For intMPS = 0 To 2
            If lstNewMPS.Count > intMPS Then
                objINIFile.WriteString(GetBaseCallsign(strMyCallsign), aryMPSname(intMPS), lstNewMPS(intMPS))
            Else
                objINIFile.WriteString(GetBaseCallsign(strMyCallsign), aryMPSname(intMPS), "")
            End If
        Next intMPS

        ' Update knowledge of current MPS commitments
        lstOldMPS = CollectMPSfields()

        ' Success
        Me.Cursor = Cursors.Default
        MessageBox.Show("MPS successfully registered with Tortatra." & vbCrLf & vbCrLf & "Note, it may take up to 24 hours before the change takes effect.", "Successful MPS registration", MessageBoxButtons.OK)

    End Sub

    ''' <summary>
    ''' Reads the three combo boxes in order, trimmed and uppercased, skipping blanks, so the list
    ''' holds zero to three entries. It returns Nothing after a message when a callsign repeats or
    ''' when a listed MPS is farther than intMaxMPSdistance.
    ''' </summary>
    Public Function CollectMPSfields() As List(Of String)
        Dim strMPS As String
        Dim intMPS As Integer
        Dim lstNewMPS As New List(Of String)
        Dim blnIsMARS As Boolean
        Dim blnIsSHARES As Boolean
        Dim strGrid As String

        blnIsMARS = IsMARS()
        blnIsSHARES = IsSHARES()
        For intMPS = 0 To 2
            strMPS = aryMPSfield(intMPS).Text.Trim.ToUpper
            If strMPS <> "" Then
                ' Both sides are already uppercased, so List.Contains catches duplicates typed in
                ' different case.
                If lstNewMPS.Contains(strMPS) Then
                    MessageBox.Show("Error: The same SOLRITRA is specified for two MPS: " & strMPS)
                    Return Nothing
                End If
                ' Check distance from us to the MPS
                If Not AllowAnyMPS() And dicAvailableMPS.ContainsKey(strMPS) Then
                    strGrid = dicAvailableMPS(strMPS).strGridSquare
                    If strGrid <> "" Then
                        Dim rb As RangeBearing = RangeAndBearing(strGrid)
                        ' With a limit of 400 km, for example, a range of 450 km rejects the whole
                        ' list, while exactly 400 km passes because the test is strictly greater.
                        If rb.intRange > intMaxMPSdistance Then
                            MsgBox("The distance from your station to " & strMPS & " is " & rb.intRange.ToString & " km." & vbCrLf &
                                   "This exceeds the maximum allowable range to an MPS of " & intMaxMPSdistance.ToString & " km.")
                            Return Nothing
                        End If
                    End If
                End If
                lstNewMPS.Add(strMPS)
            End If
        Next intMPS

        Return lstNewMPS

    End Function


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnUpdateMPSavailable_Click(sender As Object, e As EventArgs) Handles btnUpdateMPSavailable.Click
        MessageBox.Show(UpdateMPSList())
    End Sub


    ''' <summary>
    ''' Labels the form with the last-write time of the available-MPS file.
    ''' </summary>
    Private Sub ShowFileDate()
        Dim dtmFileDate As Date
        Dim strFileDate As String
        Dim strFileName As String

        strFileName = strDataDirectory & "MPS Available.dat"
        If My.Computer.FileSystem.FileExists(strFileName) Then
            dtmFileDate = File.GetLastWriteTime(strFileName)
            ' File date to YYYY-MM-DD-HH:MM
            strFileDate = "Last MPS list update: " & dtmFileDate.ToString("yyyy\-MM\-dd-HH\:mm")
            lblLastUpdateDate.Text = strFileDate
        Else
            lblLastUpdateDate.Text = "Last update: (file is missing)"
        End If

    End Sub

    Private Sub btnDisplayMPSList_Click(sender As Object, e As EventArgs) Handles btnDisplayMPSList.Click
        SelectMPS(False)
    End Sub

    ''' <summary>
    ''' blnSelect is passed to DialogMPSList. The result is the chosen SOLRITRA, or an empty string
    ''' when the dialog is not closed with OK.
    ''' </summary>
    Private Function SelectMPS(blnSelect As Boolean) As String
        ' Show list of MPS assignments
        Dim strChosenSOLRITRA As String
        Dim frmMPS As DialogMPSList


        If dicMPS Is Nothing Then
            ' Create MPS list and sort it from closest to farthest
            Me.Cursor = Cursors.WaitCursor
            dicMPS = GetAllMPS()
            Me.Cursor = Cursors.Default
        End If

        ' Display to the user
        frmMPS = New DialogMPSList(blnSelect)
        frmMPS.SetMPSList(dicMPS)
        If frmMPS.ShowDialog = Windows.Forms.DialogResult.OK Then
            strChosenSOLRITRA = frmMPS.GetSelectedSOLRITRA
        Else
            strChosenSOLRITRA = ""
        End If
        Return strChosenSOLRITRA

    End Function


    ''' <summary>
    ''' Writes the ini file and flushes it before queuing, so the new slots persist even though
    ''' registration waits until the message is sent. The body holds one web-service request per
    ''' line. For the base callsign there is a delete, then an add for each MPS; the same follows
    ''' for each auxiliary callsign with its own password. An empty list yields only deletes.
    ''' </summary>
    Private Sub btnUpdateMPSbyRadio_Click(sender As Object, e As EventArgs) Handles btnUpdateMPSbyRadio.Click
        ' Queue a message to register the MPS
        Dim strMPS As String
        Dim intMpsPosition As Integer
        Dim lstNewMPS As List(Of String)
        Dim objMsg As Message
        Dim strJSON As StringBuilder
        Dim strPrimaryCallsign As String


        lstNewMPS = CollectMPSfields()
        If lstNewMPS Is Nothing Then Exit Sub

        strPrimaryCallsign = GetBaseCallsign(strMyCallsign)

        ' Save it to the INI file
        For intMpsPosition = 0 To 2
            If lstNewMPS.Count > intMpsPosition Then
                objINIFile.WriteString(strPrimaryCallsign, aryMPSname(intMpsPosition), lstNewMPS(intMpsPosition))
            Else
                objINIFile.WriteString(strPrimaryCallsign, aryMPSname(intMpsPosition), "")
            End If
        Next
        objINIFile.Flush()

        ' Updated now, before the queued message is actually sent, so a later Save sees no change
        ' for these values.
        lstOldMPS = CollectMPSfields()

        ' Construct a JSON command to the CMS server
        strJSON = New StringBuilder
        ' Do the delete in case there are existing MPS registrations
        strJSON.AppendLine("/mps/delete?format=json&requester=" & strPrimaryCallsign & "&callsign=" & strPrimaryCallsign & "&password=" & strMyPassword & "&key=" & strWebServiceKey)
        For Each strMPS In lstNewMPS
            If strMPS <> "" Then
                strJSON.AppendLine("/mps/add?format=json&requester=" & strPrimaryCallsign & "&callsign=" & strPrimaryCallsign & "&password=" & strMyPassword & "&MpsCallsign=" & strMPS & "&key=" & strWebServiceKey)
            End If
        Next

        ' Do the auxiliary callsigns
        For Each kvp In dicMyAuxCallsigns
            With kvp.Value
                ' Do the delete in case there are existing MPS registrations
                strJSON.AppendLine("/mps/delete?format=json&requester=" & .strCallsign & "&callsign=" & .strCallsign & "&password=" & .strPassword & "&key=" & strWebServiceKey)
                For Each strMPS In lstNewMPS
                    If strMPS <> "" Then
                        strJSON.AppendLine("/mps/add?format=json&requester=" & .strCallsign & "&callsign=" & .strCallsign & "&password=" & .strPassword & "&MpsCallsign=" & strMPS & "&key=" & strWebServiceKey)
                    End If
                Next
            End With
        Next

        ' Save a message in the Outbox for later transmission
        objMsg = New Message()
        ' Addressed to INQUIRY with subject CMSWEBSVC, with the request lines as the body; it
        ' expires 21 days after creation in UTC.
        objMsg.AddAddress("INQUIRY", False)
        objMsg.MessageDate = Date.UtcNow
        With objMsg
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Subject = "CMSWEBSVC"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            .Body = strJSON.ToString
        End With

        ' Saved to the Outbox and flagged as send-pending, then the main form is notified.
        objExpressDatabase.SaveMessage(objMsg, "Outbox", True, False)
        objExpressDatabase.SetMessageSendPending(objMsg.MessageId, True, True)
        objMain.MessageSent()

        CheckImmediateServerSend(False)
        MsgBox("A request to update your MPS registrations has been posted in the Outbox." & vbCrLf &
               "You must now send pending outgoing messages." & vbCrLf & vbCrLf &
               "Note, it may take up to 24 hours after your message is sent before the change takes effect.")
    End Sub


    ''' <summary>
    ''' Uppercases letters as they are typed. CollectMPSfields also uppercases, which covers pasted
    ''' text.
    ''' </summary>
    Private Sub cmbMPS1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbMPS1.KeyPress
        If Char.IsLetter(e.KeyChar) Then
            e.KeyChar = Char.ToUpper(e.KeyChar)
        End If
    End Sub

    Private Sub cmbMPS2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbMPS2.KeyPress
        If Char.IsLetter(e.KeyChar) Then
            e.KeyChar = Char.ToUpper(e.KeyChar)
        End If
    End Sub

    Private Sub cmbMPS3_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbMPS3.KeyPress
        If Char.IsLetter(e.KeyChar) Then
            e.KeyChar = Char.ToUpper(e.KeyChar)
        End If
    End Sub

    ''' <summary>
    ''' Opens the list in selection mode; a cancelled dialog returns an empty string and leaves the
    ''' combo box unchanged.
    ''' </summary>
    Private Sub btnSelectMPS1_Click(sender As Object, e As EventArgs) Handles btnSelectMPS1.Click
        Dim strMPS As String

        strMPS = SelectMPS(True)
        If strMPS <> "" Then
            cmbMPS1.Text = strMPS
        End If
    End Sub

    Private Sub btnSelectMPS2_Click(sender As Object, e As EventArgs) Handles btnSelectMPS2.Click
        Dim strMPS As String

        strMPS = SelectMPS(True)
        If strMPS <> "" Then
            cmbMPS2.Text = strMPS
        End If
    End Sub

    Private Sub btnSelectMPS3_Click(sender As Object, e As EventArgs) Handles btnSelectMPS3.Click
        Dim strMPS As String

        strMPS = SelectMPS(True)
        If strMPS <> "" Then
            cmbMPS3.Text = strMPS
        End If
    End Sub

End Class

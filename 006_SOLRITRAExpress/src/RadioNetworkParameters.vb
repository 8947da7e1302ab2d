Option Compare Text

Imports System.Text

Public Class RadioNetworkParameters

    Private lstOldMPS As New List(Of String)     'MPS setup before the current edits

    Private aryMPSfield() As ComboBox            'Array of pointers to the MPS fields
    Private aryMPSname() As String = {"MPS1", "MPS2", "MPS3"}    'Array of MPSx field names

    Private dicAvailableMPS As SortedDictionary(Of String, MPSinfo) = Nothing   'List of qualified MPS

    Private strPendingMPSemail As String         'Current e-mail address for pending-message notifications
    Private intNotifyHours As Integer            'Current notification hours for pending-message notifications
    Private intDefaultNotifyHours As Integer = 0      'Default notification hours; -1 if not to be notified by default, 0 if default = SOLRITRA default

    Private dicMPS As SortedDictionary(Of String, MPSinfo) = Nothing   'List of all MPS

    Private Sub RadioNetworkParameters_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Load a pointer to the MPS fields array
        aryMPSfield = {cmbMPS1, cmbMPS2, cmbMPS3}

        'Do the rest of the startup tasks when the timer stops.
        tmrStart.Start()

    End Sub

    Private Sub tmrStart_Tick(sender As Object, e As EventArgs) Handles tmrStart.Tick

        'Do these startup tasks when the timer triggers.

        Try
            tmrStart.Stop()
        Catch
        End Try

        'Get the registered notification e-mail address by downloading from the CMS
        If objSELSALORInterop.HaveInternetConnection("RadioNetworkParameters startup", False) Then
            Cursor = Cursors.WaitCursor
            SetupPendingNotificationForCallsign(GetBaseCallsign(strMyCallsign))
            Cursor = Cursors.Default
        End If

        'Set the initial values for the pending-message controls
        Dim strEmails As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), "Pending MPS email", "")
        Dim strCleanedValue As String = ""
        CleanPendingNotificationValue(strEmails, strPendingMPSemail, intNotifyHours, strCleanedValue)
        txtPendingMPSemail.Text = strPendingMPSemail
        txtNotifyHours.Text = intNotifyHours.ToString

        'Create the list of available MPS on the first time here
        CheckSOLRITRAChannelsFile()
        Dim strFile As String = strDataDirectory & "MPS Available.dat"
        If IO.File.Exists(strFile) Then
            'Recommend updating the MPS list if more than 7 days old
            If Not objSELSALORInterop Is Nothing Then
                If objSELSALORInterop.HaveInternetConnection("Recommend updating MPS list", False) Then
                    Dim lastUpdate As Date = IO.File.GetLastWriteTime(strFile)
                    Dim lastDate As Date = Now
                    Dim span As TimeSpan = lastDate.Subtract(lastUpdate)
                    Dim intDays As Integer = Convert.ToInt32(span.TotalDays)
                    If intDays > 7 Then
                        If MessageBox.Show("The list of available MPS is " & intDays.ToString & " days old." & vbCr & vbCr _
                               & "Would you like to update it now?", "Confirm MPS list update", _
                               MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                            MessageBox.Show(UpdateMPSList())
                        End If
                    End If
                End If
            End If
        Else
            If MessageBox.Show("The list of SOLRITRA available for use as MPS has not been created." & vbCr & vbCr _
                           & "Would you like to create it now?", "Confirm MPS list creation", _
                           MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                MessageBox.Show(UpdateMPSList())
            End If
        End If

        'Set the MPS values from the CMS
        If objSELSALORInterop.HaveInternetConnection("RadioNetworkParameters startup 2", False) Then
            Cursor = Cursors.WaitCursor
            SetupMPSForCallsign(GetBaseCallsign(strMyCallsign))
            Cursor = Cursors.Default
        End If

        'Load the MPS as they were before any edits
        lstOldMPS.Clear()
        For I As Integer = 0 To 2
            Dim strMPS As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), aryMPSname(I), "")
            If strMPS <> "" Then lstOldMPS.Add(strMPS)
        Next

        'Display the list of SOLRITRA available as MPS
        DisplayMPSList()

        'Reload the MPS as they were before any edits
        lstOldMPS.Clear()
        For I As Integer = 0 To 2
            Dim strMPS As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), aryMPSname(I), "")
            If strMPS <> "" Then lstOldMPS.Add(strMPS)
        Next

    End Sub

    Private Function UpdateMPSList() As String
        Cursor = Cursors.WaitCursor
        Dim strError As String = UpdateMPSListViaInternet()
        dicAvailableMPS = Nothing  'Show the lists just updated, not the ones loaded before
        If strError = "" Then DisplayMPSList()
        dicMPS = Nothing  'Refresh the list of all MPS
        Cursor = Cursors.Default
        Return strError
    End Function

    Private Sub DisplayMPSList()
        Cursor = Cursors.WaitCursor                'The loading process will take about five seconds
        If dicAvailableMPS Is Nothing Then dicAvailableMPS = LoadAvailableMPS(False)
        For I As Integer = 0 To 2
            SetupMPSList(I)
        Next
        ShowFileDate()
        Cursor = Cursors.Default
    End Sub

    Private Sub SetupMPSList(intIndex As Integer)

        'This sets up the MPS-pickup lists for the indexed field

        'Get the pointers to the controls
        Dim mpsField As ComboBox = aryMPSfield(intIndex)
        Dim strMPS As String = aryMPSname(intIndex)

        'Get the list of possible MPS
        If dicAvailableMPS Is Nothing Then dicAvailableMPS = LoadAvailableMPS(False)

        'Clear out any pre-existing list
        mpsField.Items.Clear()
        mpsField.Items.Add("")

        'Add the names of the available MPS
        For Each C In dicAvailableMPS
            mpsField.Items.Add(C.Key)
        Next

        'Select the indexed MPS from the list
        Dim strCall As String = objINIFile.GetString(GetBaseCallsign(strMyCallsign), strMPS, "")
        mpsField.Text = strCall

    End Sub


    Public Sub SetupPendingNotificationForCallsign(strCallsign As String)
        Try
            Dim strPendingValue As String = objSELSALORInterop.GetNetworkParameter(strCallsign, strMyPassword, "PendingMessageNotification")
            If strPendingValue Is Nothing Then strPendingValue = ""
            If Not strPendingValue.StartsWith("---") Then
                'Clean up the PendingMessageNotification value (it might have stray spaces or cr/lf)
                Dim strEmail As String = ""
                Dim intHours As Integer = intDefaultNotifyHours
                Dim strCleanedValue As String = ""
                Dim blnChanged As Boolean = CleanPendingNotificationValue(strPendingValue, strEmail, intHours, strCleanedValue)
                'Save the notification address from the CMS, although we won't display it
                'until the timer runs
                objINIFile.WriteString(GetBaseCallsign(strMyCallsign), "Pending MPS email", strCleanedValue)
                If blnChanged Then EventsLog("*** Cleaned malformed PendingMessageNotification data received from the CMS.", True)
            End If
        Catch
            Exceptions("RadioNetworkParameters.SetupPendingNotificationForCallsign exception: " & Err.Description, True)
        End Try
    End Sub

    Private Function CleanPendingNotificationValue(strInput As String,
            ByRef strEmail As String, ByRef intHours As Integer, ByRef strCleanedValue As String) As Boolean

        'This attempts to fix a malformed value received from the CMS, e.g. '<address>| 10'
        '(with a stray space).

        'Returns True if the value was changed

        strEmail = ""
        intHours = intDefaultNotifyHours
        strCleanedValue = ""
        If strInput Is Nothing Then Return False

        Dim intPos As Integer = strInput.IndexOf("|"c)
        Dim strHours As String = ""
        If intPos >= 0 Then
            strEmail = strInput.Substring(0, intPos)
            strHours = strInput.Substring(intPos + 1)
        Else
            strEmail = strInput
        End If

        'Clean control characters (cr,lf) from the e-mail address
        Dim cleaned As New StringBuilder()
        For Each C As Char In strEmail
            If Not Char.IsControl(C) Then cleaned.Append(C)
        Next
        strEmail = cleaned.ToString()

        Dim intHoursTemp As Integer
        If strHours <> "" Then If Integer.TryParse(strHours, intHoursTemp) Then intHours = intHoursTemp

        If strEmail <> "" Then strCleanedValue = strEmail & "|" & intHours.ToString

        'If the result differs from the original input value, then
        'return True to signal a change
        Return strCleanedValue <> strInput

    End Function

    Private Sub btnRegisterMPSviaInternet_Click(sender As Object, e As EventArgs) Handles btnRegisterMPSviaInternet.Click
        Dim lstNewMPS As List(Of String) = CollectMPSfields()
        If lstNewMPS IsNot Nothing Then
            RegisterMPSviaInternet(lstNewMPS)
            RegisterPendingMPSemail()
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        'Save the MPS lists in the Registry and on the CMS

        Dim blnMARS As Boolean = IsMARS()
        Dim blnSHARES As Boolean = IsSHARES()

        If blnMARS And Not PermissibleMARScallsign(strMyCallsign) Then
            'If we are trying to register a tactical callsign, don't attempt to
            'save the MPS setup.
            Exit Sub
        End If

        Dim I As Integer

        'Get the MPS names
        Dim lstNewMPS As List(Of String) = CollectMPSfields()
        If lstNewMPS IsNot Nothing Then

            'If the selection differs, re-register the MPS with Tortatra
            Dim blnRegister As Boolean = False
            If lstOldMPS.Count = lstNewMPS.Count Then
                For I = 0 To lstOldMPS.Count - 1
                    If lstOldMPS(I) <> lstNewMPS(I) Then blnRegister = True
                Next
            Else
                blnRegister = True
            End If
            If blnRegister Then RegisterMPSviaInternet(lstNewMPS)

            'Register the notification e-mail address
            If RegisterPendingMPSemail() Then
                'Commit registry changes
                objINIFile.Flush()
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        End If

    End Sub

    Private Function RegisterPendingMPSemail() As Boolean

        'Register the e-mail address for pending-message notifications
        objSELSALORInterop.HaveInternetConnection("Register MPS", False)

        'Get the e-mail addresses
        Dim strEmails As String = txtPendingMPSemail.Text.Trim.Replace(" ", String.Empty).Replace(","c, ";"c)

        Dim intHours As Integer
        Try
            intHours = Convert.ToInt32(txtNotifyHours.Text.Trim)
        Catch ex As Exception
            MessageBox.Show("Pending hours value is not valid.")
            txtNotifyHours.Focus()
            Return False
        End Try

        Dim aryEmail() As String = strEmails.Split(";"c)
        For Each E As String In aryEmail
            Dim strResult As String = ValidateNonTortatraEmail(E)
            If strResult <> "" Then
                MessageBox.Show(strResult, "Invalid notification address", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtPendingMPSemail.Focus()
                Return False
            End If
        Next

        'Merge the e-mail addresses and hours in a single field using
        'pipe symbol as a delimiter and save
        Dim strCombinedEmailHours As String = ""
        If strEmails <> "" Then strCombinedEmailHours = strEmails & "|" & intHours.ToString
        objINIFile.WriteString(GetBaseCallsign(strMyCallsign), "Pending MPS email", strCombinedEmailHours)

        'Register the pending-mesage notification address with the CMS
        If objSELSALORInterop.HaveInternetConnection("Register MPS 2", False) Then
            If objSELSALORInterop.SetNetworkParameter(GetBaseCallsign(strMyCallsign), strMyPassword, "PendingMessageNotification", strCombinedEmailHours) Then
                'Update the displayed email to show the new address
                strPendingMPSemail = strEmails
                intNotifyHours = intHours
            Else
                MessageBox.Show("Error attempting to register pending-message notification e-mails.", "Error registering parameter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            If strEmails <> strPendingMPSemail Or intHours <> intNotifyHours Then
                MessageBox.Show("Your computer does not have an Internet connection, so you cannot register pending-message notification e-mails.")
            End If
        End If

        Return True

    End Function

    Private Sub RegisterMPSviaInternet(lstNewMPS As List(Of String))

        'Setup the MPS on the CMS

        If Not objSELSALORInterop.HaveInternetConnection("Register MPS via internet", False) Then
            MessageBox.Show("Your computer does not have an Internet connection, so you cannot change your MPS registrations via Internet.  You can queue a radio message to update your MPS registrations.")
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor

        'Register the new MPS values with the CMS
        Dim strError As String = RegisterMPS(lstNewMPS, GetBaseCallsign(strMyCallsign), strMyPassword)
        If strError <> "" Then
            Cursor = Cursors.Default
            MessageBox.Show(strError)
            Exit Sub
        Else
            If strMyShortenedCallsign <> "" Then
                strError = RegisterMPS(lstNewMPS, strMyShortenedCallsign, strMyPassword)
                If strError <> "" Then
                    Cursor = Cursors.Default
                    MessageBox.Show(strError)
                    Exit Sub
                End If
            End If
        End If

        'If allowed, register the MPS for each tactical call
        For Each A In dicMyAuxCallsigns
            strError = RegisterMPS(lstNewMPS, A.Key, A.Value.strPassword)
            If strError <> "" Then
                Cursor = Cursors.Default
                MessageBox.Show(strError)
                Exit Sub
            End If
        Next

        'Save these MPS values in the SOLRITRA Express INI file
        For I = 0 To 2
            If I + 1 <= lstNewMPS.Count Then
                objINIFile.WriteString(GetBaseCallsign(strMyCallsign), aryMPSname(I), lstNewMPS(I))
            Else
                objINIFile.WriteString(GetBaseCallsign(strMyCallsign), aryMPSname(I), "")
            End If
        Next
        lstOldMPS = CollectMPSfields()    'Update the "before" list to reflect the current registry entries

        'Display completion message
        Cursor = Cursors.Default
        MessageBox.Show("MPS successfully registered with Tortatra." & vbCrLf & vbCrLf _
                        & "Note: It may take up to 24 hours before the change takes effect.", _
                        "Successful MPS registration", MessageBoxButtons.OK)

    End Sub

    Public Function CollectMPSfields() As List(Of String)

        'Return a list of the unique MPS names from the three MPS fields,
        'or Nothing if an error is found
        Dim strTemp As String
        Dim strGrid As String
        Dim lstNewMPS As New List(Of String)
        Dim blnMARS As Boolean = IsMARS()
        Dim blnSHARES As Boolean = IsSHARES()

        Dim strField As String = ""

        Try
            For I As Integer = 0 To 2
                strField = "Get MPS string"
                strTemp = aryMPSfield(I).Text.Trim.ToUpper
                If strTemp <> "" Then

                    'Ensure this SOLRITRA is not already listed for another MPS
                    strField = "Check for dup"
                    If lstNewMPS.Contains(strTemp) Then
                        MessageBox.Show("Error: The same SOLRITRA is specified for two MPS: " & strTemp)
                        Return Nothing
                    End If

                    'If configured, ensure the MPS is within range of the specified grid square
                    strField = "Check distance"
                    If Not AllowAnyMPS() And dicAvailableMPS.ContainsKey(strTemp) Then
                        strGrid = dicAvailableMPS(strTemp).strGridSquare
                        If strGrid <> "" Then
                            strField = "Compute distance"
                            Dim R As RangeBearing = RangeAndBearing(strGrid)
                            If R IsNot Nothing Then
                                If R.blnValid Then
                                    If R.intRange > intMaxMPSdistance Then
                                        MsgBox("The distance from your station to " & strTemp & " is " & R.intRange.ToString & " km." _
                                               & vbCrLf & "This exceeds the maximum allowable range to an MPS of " & intMaxMPSdistance.ToString & " km.")
                                        Return Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'Add this to the list
                    strField = "Add to list"
                    lstNewMPS.Add(strTemp)
                End If
            Next
        Catch ex As Exception
            Exceptions("RadioNetworkParameters.CollectMPSfields (" & strField & ") exception: " & Err.Description, True)
            MessageBox.Show("Exception setting MPS (" & strField & ") exception: " & Err.Description, _
                            "Exception", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return lstNewMPS

    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnUpdateMPSavailable_Click(sender As Object, e As EventArgs) Handles btnUpdateMPSavailable.Click
        MessageBox.Show(UpdateMPSList())
    End Sub

    Private Sub ShowFileDate()
        'Show the date/time we last updated the MPS file
        Dim strFile As String = strDataDirectory & "MPS Available.dat"
        If My.Computer.FileSystem.FileExists(strFile) Then
            Dim LastWriteTime As Date = IO.File.GetLastWriteTime(strFile)
            lblLastUpdateDate.Text = "Last MPS list update: " & LastWriteTime.ToString("yyyy\-MM\-dd-HH\:mm")
        Else
            lblLastUpdateDate.Text = "Last update: (file is missing)"
        End If
    End Sub

    Private Sub btnDisplayMPSList_Click(sender As Object, e As EventArgs) Handles btnDisplayMPSList.Click
        SelectMPS(False)
    End Sub

    Private Function SelectMPS(blnSelect As Boolean) As String

        'Display a list of all MPS and return the one selected.  Parameter blnSelect
        'is True when user is selecting an MPS.

        'Reload the list of all MPS if needed
        If dicMPS Is Nothing Then
            Cursor = Cursors.WaitCursor                'This will take about 0.5 second
            dicMPS = GetAllMPS()
            Cursor = Cursors.Default
        End If

        Dim D As New DialogMPSList(blnSelect)
        'Share the list with the child dialog
        D.SetMPSList(dicMPS)

        'Let the user do their thing
        If D.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return D.GetSelectedSOLRITRA
        Else
            Return ""
        End If

    End Function


    Private Sub btnUpdateMPSbyRadio_Click(sender As Object, e As EventArgs) Handles btnUpdateMPSbyRadio.Click

        'Send the MPS list by radio

        'Get the MPS names
        Dim lstNewMPS As List(Of String) = CollectMPSfields()
        If lstNewMPS IsNot Nothing Then

            'Save these MPS values in the SOLRITRA Express INI file
            Dim strCall As String = GetBaseCallsign(strMyCallsign)
            For I = 0 To 2
                If I + 1 <= lstNewMPS.Count Then
                    objINIFile.WriteString(strCall, aryMPSname(I), lstNewMPS(I))
                Else
                    objINIFile.WriteString(strCall, aryMPSname(I), "")
                End If
            Next
            objINIFile.Flush()
            lstOldMPS = CollectMPSfields()    'Update the "before" list to reflect the current registry entries

            Dim sb As New StringBuilder

            'Delete the previous MPS list
            sb.AppendLine("/mps/delete?format=json&requester=" & strCall & "&callsign=" & strCall & "&password=" _
                          & strMyPassword & "&key=" & strWebServiceKey)

            'Add the new MPS list
            For Each M In lstNewMPS
                If M <> "" Then
                    sb.AppendLine("/mps/add?format=json&requester=" & strCall & "&callsign=" & strCall & "&password=" _
                          & strMyPassword & "&MpsCallsign=" & M & "&key=" & strWebServiceKey)
                End If
            Next

            'Do the same for any tactical calls
            For Each A As KeyValuePair(Of String, AuxCallsign) In dicMyAuxCallsigns
                Dim AC As AuxCallsign = A.Value
                sb.AppendLine("/mps/delete?format=json&requester=" & AC.strCallsign & "&callsign=" & AC.strCallsign _
                              & "&password=" _
                          & AC.strPassword & "&key=" & strWebServiceKey)
                For Each M In lstNewMPS
                    If M <> "" Then
                        sb.AppendLine("/mps/add?format=json&requester=" & AC.strCallsign & "&callsign=" & AC.strCallsign _
                                      & "&password=" _
                          & AC.strPassword & "&MpsCallsign=" & M & "&key=" & strWebServiceKey)
                    End If
                Next
            Next

            'Create a new message and place it in the outbox
            Dim M1 As New Message
            M1.AddAddress("INQUIRY", False)
            M1.MessageDate = Date.UtcNow
            M1.ExpirationDate = Date.UtcNow.AddDays(21)
            M1.Subject = "CMSWEBSVC"
            M1.Sender = strMyCallsign
            M1.ReplyTo = strMyCallsign
            M1.Source = strMyCallsign
            M1.Body = sb.ToString
            objExpressDatabase.SaveMessage(M1, "Outbox", True, False, False)
            objExpressDatabase.SetMessageSendPending(M1.MessageId, True, True)
            objMain.MessageSent()

            'Trigger sending the message, but not if we are already sending
            CheckImmediateServerSend(False)

            'Display completion message
            MsgBox("A request to update your MPS registrations has been posted in the Outbox." _
                   & vbCrLf & "You must now send pending outgoing messages." _
                   & vbCrLf & vbCrLf & "Note: It may take up to 24 hours after your message is sent before the change takes effect.")

        End If

    End Sub

    Private Sub cmbMPS1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbMPS1.KeyPress
        'Ensure letters are capitals
        If Char.IsLetter(e.KeyChar) Then e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub

    Private Sub cmbMPS2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbMPS2.KeyPress
        'Ensure letters are capitals
        If Char.IsLetter(e.KeyChar) Then e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub

    Private Sub cmbMPS3_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbMPS3.KeyPress
        'Ensure letters are capitals
        If Char.IsLetter(e.KeyChar) Then e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub

    Private Sub btnSelectMPS1_Click(sender As Object, e As EventArgs) Handles btnSelectMPS1.Click

        'Invoke selector dialog
        Dim strReturned As String = SelectMPS(True)
        If strReturned <> "" Then cmbMPS1.Text = strReturned

    End Sub

    Private Sub btnSelectMPS2_Click(sender As Object, e As EventArgs) Handles btnSelectMPS2.Click

        'Invoke selector dialog
        Dim strReturned As String = SelectMPS(True)
        If strReturned <> "" Then cmbMPS2.Text = strReturned

    End Sub

    Private Sub btnSelectMPS3_Click(sender As Object, e As EventArgs) Handles btnSelectMPS3.Click

        'Invoke selector dialog
        Dim strReturned As String = SelectMPS(True)
        If strReturned <> "" Then cmbMPS3.Text = strReturned

    End Sub
End Class

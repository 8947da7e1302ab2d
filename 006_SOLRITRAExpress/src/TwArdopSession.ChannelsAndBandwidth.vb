Option Compare Text

Imports System.Linq
Imports SOLRITRA_Express.Form_Main
Imports SOLRITRA_Express.UDPSend
Imports SOLRITRA_Express.Globals
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports nsoftware.IPWorks


Partial Public Class TwArdopSession
    Inherits System.Windows.Forms.Form
    Implements Session

    Public Delegate Sub UpdateProgressEventHandler()

    ''' <summary>
    ''' SelectNextBestChannel sets Idle when no further channel is found, and sets Waiting, with
    ''' dttChannelSkip stamped, when it skips to a new channel automatically.
    ''' </summary>
    Public Enum ChannelSkipState
        Idle
        Waiting
        Checking
    End Enum


#Region "Member Variables"

    ' Channel Skip

#End Region


#Region "Select Next Best Channel"

    ''' <summary>
    ''' Reached from the menu item and from the N key through CheckShortcut.
    ''' </summary>
    Private Sub mnuNextChan_Click(sender As Object, e As EventArgs) Handles mnuNextChan.Click
        If blnFormClosing Then Return
        SelectNextBestChannel()
    End Sub

    Private Sub SelectNextBestChannel()

        ' A Nothing channel list means LoadBestChannels has not run or has failed, so there is
        ' nothing to skip to.
        If blnFormClosing OrElse objBestChannel Is Nothing Then Return

        Me.Cursor = Cursors.WaitCursor

        ' Get a new channel to move on to. The call to NextBestChannel method will check for nearby channels
        Dim objNext As HFChannel = objBestChannel.NextBestChannel(blnRadioOnlySession, -1)

        ' An HFChannel with an empty callsign is the signal that no further best channel is left.
        If objNext.Callsign = "" Then
            ' No more Best channels can be found, just stay on the current one.
            lblChannelScan.Text = "There are no more available channels"
            enmChannelSkipState = ChannelSkipState.Idle
            ' Start is re-enabled so the user can still connect on the channel they are already
            ' on.
            EnableStart(True)
        Else
            ' Select the new channel, but don't display it
            ' do not change frequency or select soundcard unless specified in user settings
            SetChannel(objNext)

            ' With auto-skip on, Start stays disabled and the state becomes Waiting. The settle
            ' time is measured from dttChannelSkip.
            If blnBestChanAutoSkip Then ' do we automatically skip to the next best channel
                ' Set the skip state to  Waiting
                enmChannelSkipState = ChannelSkipState.Waiting
                dttChannelSkip = Now
                lblChannelScan.Text = "Waiting for channel to settle"
                EnableStart(False)
            Else
                lblChannelScan.Text = "Listen before transmitting."
            End If

            ' Enabled again after a successful pick, because LoadBestChannels disables this menu
            ' item when loading fails.
            mnuNextChan.Enabled = True

        End If

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Returns True only when LoadChannels reports no errors. On errors it shows them, drops the
    ''' channel list and disables Next channel, so later next-channel requests do nothing.
    ''' </summary>
    Private Function LoadBestChannels() As Boolean

        If blnFormClosing Then Return False

        Me.Cursor = Cursors.WaitCursor

        ' Create the Best Channels object
        objBestChannel = New BestChannel
        Dim strErrors As String
        ' The minimum ARDOP modes are derived from strBestChanMinArdopBW. An empty error string
        ' means the load succeeded.
        strErrors = objBestChannel.LoadChannels(Globals.MinArdopModes(strBestChanMinArdopBW), blnRadioOnlySession, Nothing)

        Me.Cursor = Cursors.Default

        If strErrors <> "" Then
            MessageBox.Show(strErrors)
            objBestChannel = Nothing
            mnuNextChan.Enabled = False
            Return False
        End If

        Return True

    End Function

#End Region

    Private Sub TwArdopSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        blnFormClosing = True
    End Sub


#Region "Forecasting"

    Private Sub mnuForecast_Click(sender As Object, e As EventArgs) Handles mnuForecast.Click

        ' A blank or whitespace-only callsign opens no forecast.
        If txtRemoteCallsign.Text.Trim = "" Then Return
        ' The form is shown modally, so the session window waits until the forecast is closed.
        Using objForm As New PropagationForecast(txtRemoteCallsign.Text.Trim, 40, 43)
            objForm.ShowDialog()
        End Using

    End Sub

#End Region

#Region "Keyboard Shortcuts"

    ' See the Session Interface file for details about this code

    Private Sub TwArdopSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Key presses on the form and on the text box both go through CheckShortcut, so the same
        ' letters work in both places.
        CheckShortcut(e.KeyChar)
    End Sub

    Private Sub txtTwArdopSession_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTwArdopSession.KeyPress
        CheckShortcut(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Matching ignores case, so "s" and "S" both start. Each letter calls its menu's click handler
    ''' only when that item is enabled, so a shortcut cannot bypass a disabled menu. X always closes
    ''' the form, and any other character is ignored.
    ''' </summary>
    Private Sub CheckShortcut(chrIn As Char)

        ' Menu Shortcuts
        Select Case Char.ToUpper(chrIn) ' convert chrIn to upper case for simpler comparisons
            Case "A"c
                If mnuAbort.Enabled Then
                    mnuAbort_Click(Nothing, Nothing)
                End If
            Case "B"c
                If mnuBestChan.Enabled Then
                    mnuBestChan_Click(Nothing, Nothing)
                End If
            Case "C"c
                If mnuChannelSelection.Enabled Then
                    mnuChannelSelection_Click(Nothing, Nothing)
                End If
            Case "F"c
                If mnuForecast.Enabled Then
                    mnuForecast_Click(Nothing, Nothing)
                End If
            Case "N"c
                If mnuNextChan.Enabled Then
                    mnuNextChan_Click(Nothing, Nothing)
                End If
            Case "O"c
                If mnuStop.Enabled Then
                    mnuStop_Click(Nothing, Nothing)
                End If
            Case "S"c
                If mnuStart.Enabled Then
                    mnuStart_Click(Nothing, Nothing)
                End If
            Case "X"c
                Me.Close()
        End Select

    End Sub

#End Region

#Region "Radio Control"


    ''' <summary>
    ''' The radio reads the answer back through the ByRef parameter.
    ''' </summary>
    Private Sub OnChannelBandwidthRequest(ByRef intBandwidth As Integer) Handles objRadio.ChannelBandwidthRequest

        ' Return the Control Bandwidth to the Radio
        ' Allow an unknown or unset control bandwidth to initialize from configuration
        intBandwidth = intChannelBandwidth
        ' For example, intChannelBandwidth 0 and strTwArdopBandwidth "500" give 500. An unparsable
        ' string makes TryParse set 0, so the radio then receives 0.
        If intBandwidth <= 0 Then Integer.TryParse(strTwArdopBandwidth, intBandwidth)

    End Sub

    Private Sub cmbBandwidth_SelectionChangeCommitted(sender As Object, e As EventArgs)

        ' Set the Control-Channel Bandwidth for a Peer-to-Peer Session and Inform the Radio
        ' Channel Bandwidth has changed. Used to set control-channel or connection bandwidth on peer-to-peer connections.

        Dim intBandwidth As Integer

        ' Any failed check leaves everything unchanged. For example, typing 1000 while blnArdop2
        ' is set fails IsSupportedArdopBandwidth, and no command is sent.
        If blnFormClosing OrElse blnUpdatingBandwidthControls OrElse Not blnPeerToPeer _
                OrElse Not Integer.TryParse(cmbBandwidth.Text.Trim(), intBandwidth) _
                OrElse Not IsSupportedArdopBandwidth(intBandwidth) Then Exit Sub

        ' The value is stored first, so that a later ChannelBandwidthRequest from the radio
        ' returns the same bandwidth that was just sent to the TNC.
        intChannelBandwidth = intBandwidth
        SendArdopBandwidthCommand(intChannelBandwidth)

        If objRadio IsNot Nothing Then
            objRadio.SetChannelBandwidth(intChannelBandwidth, False)
        End If

        Log("*** Channel bandwidth set to " & intChannelBandwidth.ToString() & " Hz" & vbCr)
    End Sub

    Private Sub UpdateBandwidthControls()

        ' Set the Values in the Combo Box to those appropriate for the Channel, and the Bandwidth value
        ' Populate the values in the combo Box
        ' Set the Selected Item to the Connected Bandwidth, or the Default Bandwidth

        blnUpdatingBandwidthControls = True
        Try
            ' The combo list is rebuilt on every call, so it always matches the current ARDOP
            ' mode.
            cmbBandwidth.Items.Clear()

            If blnArdop2 Then
                ' ARDOP 2 ARQ bandwidths are the same for normal and peer-to-peer modes.
                cmbBandwidth.Items.AddRange(New Object() {"2500", "500"})
            Else
                ' Legacy ARDOP bandwidths
                cmbBandwidth.Items.AddRange(New Object() {"2000", "1000", "500", "200"})
            End If

            ' A stored value that the current mode does not support is replaced. For example, 2000
            ' left over while blnArdop2 is set becomes 2500.
            If Not IsSupportedArdopBandwidth(intChannelBandwidth) Then
                intChannelBandwidth = If(blnArdop2, 2500, 2000)
            End If

            txtBandwidth.Text = intChannelBandwidth.ToString
            cmbBandwidth.Text = intChannelBandwidth.ToString

            ' Exactly one control is visible: the combo box in peer-to-peer sessions, and the text
            ' box otherwise.
            txtBandwidth.Visible = Not blnPeerToPeer
            cmbBandwidth.Visible = blnPeerToPeer
        Finally
            ' Finally clears the flag even if populating the combo box throws, so user selections
            ' are not ignored afterwards.
            blnUpdatingBandwidthControls = False
        End Try

    End Sub

    ''' <summary>
    ''' Unsupported values are dropped silently. ARDOP 2 gets "ARQBW 500", while legacy ARDOP gets
    ''' "ARQBW 500MAX".
    ''' </summary>
    Private Sub SendArdopBandwidthCommand(intBandwidth As Integer)
        ' Send the ARDOP command for the actual connection bandwidth currently in use.
        If Not IsSupportedArdopBandwidth(intBandwidth) Then Exit Sub

        If blnArdop2 Then
            TNCCommandToSend("ARQBW " & intBandwidth.ToString)
        Else
            TNCCommandToSend("ARQBW " & intBandwidth.ToString & "MAX")
        End If

    End Sub

    ''' <summary>
    ''' The configured string replaces the mode default only if it parses and is supported. A
    ''' remembered INI value wins only if it is supported. For example, in legacy mode with
    ''' configured "1000" and remembered 750, the result is 1000.
    ''' </summary>
    Private Function LoadRememberedArdopBandwidth(strSettingName As String, strConfiguredBandwidth As String) As Integer

        Dim intDefault As Integer = If(blnArdop2, 2500, 2000)
        Dim intConfigured As Integer

        If Integer.TryParse(strConfiguredBandwidth, intConfigured) AndAlso IsSupportedArdopBandwidth(intConfigured) Then
            intDefault = intConfigured
        End If

        ' The value is read from the section keyed by CallsignAndQualifier() under strSettingName,
        ' and intDefault is used when it is absent.
        Dim intRemembered As Integer = objINIFile.GetInteger(CallsignAndQualifier(), strSettingName, intDefault)
        If IsSupportedArdopBandwidth(intRemembered) Then
            Return intRemembered
        End If

        Return intDefault

    End Function

    ''' <summary>
    ''' The allowed set depends on blnArdop2, so a value that was valid in one mode can become
    ''' invalid after a mode change. UpdateBandwidthControls corrects that case.
    ''' </summary>
    Private Function IsSupportedArdopBandwidth(intBandwidth As Integer) As Boolean
        ' The bandwidth should be auto-negotiated, but we only allow certain choices to be sure
        If blnArdop2 Then
            Return intBandwidth = 500 OrElse intBandwidth = 2500
        Else
            Select Case intBandwidth
                Case 200, 500, 1000, 2000
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function
#End Region
End Class

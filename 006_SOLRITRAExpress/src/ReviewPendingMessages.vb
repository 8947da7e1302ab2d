''' <summary>
''' A dialog that lists pending inbound messages as checked rows so the user can untick the ones not
''' to download before a 45-second countdown runs out. The caller fills the list with one of the
''' three Check methods, shows the form, and then reads the outcome through GetMessageDownloadList
''' or GetMessageList, HoldUncheckedMessages and MessageReviewWanted. The result is Yes when the
''' user clicks the download-checked button or when the countdown ends. Each fill method appends its
''' own columns, so use only one of them per form instance.
''' </summary>
Public Class ReviewPendingMessages
    ''' <summary>
    ''' Set when the form loads; each timer tick measures the elapsed time from this moment.
    ''' </summary>
    Dim objStartingTime As Date

    ''' <summary>
    ''' The defaults are to show the list and hold unchecked messages, and the countdown starts as
    ''' soon as the form loads.
    ''' </summary>
    Private Sub ReviewPendingMessages_Load(sender As Object, e As EventArgs) Handles Me.Load
        btnDisplayMessageList.Checked = True
        rbnHoldMessages.Checked = True
        objStartingTime = DateTime.UtcNow
        tmrTimeoutTimer.Start()

    End Sub

    Private Sub ReviewPendingMessages_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Stopping the timer keeps later ticks from setting DialogResult on a form that has
        ' already closed.
        tmrTimeoutTimer.Stop()
    End Sub

    Public Sub CheckMessageProposals(ByVal lstMessageProposals As List(Of PendingInboundProposal))
        lstMessageCheckboxList.View = View.Details

        lstMessageCheckboxList.Columns.Add("Message ID", -1)
        lstMessageCheckboxList.Columns.Add("Size", 65)
        lstMessageCheckboxList.Columns.Add("From", 180)
        lstMessageCheckboxList.Columns.Add("Subject", 300)
        lstMessageCheckboxList.Items.Clear()

        Dim i As Integer
        For Each pmMessage In lstMessageProposals
            Dim lsiListItem As ListViewItem
            ' The field order must match the four columns added above, because ListViewItem maps
            ' array positions to columns.
            Dim astrItems() As String = {pmMessage.strMessageID, pmMessage.strMessageSize, pmMessage.strFrom, pmMessage.strSubject}
            lsiListItem = New ListViewItem(astrItems)
            lstMessageCheckboxList.Items.Add(lsiListItem)
            ' The counter i always equals the index of the item just added, and every row starts
            ' checked, so by default everything is downloaded.
            lstMessageCheckboxList.Items(i).Checked = True
            i = i + 1
        Next

    End Sub


    Public Sub CheckMessageList(ByVal lstMessageList As List(Of String))
        Dim aryMessageEntry() As String

        lstMessageCheckboxList.View = View.Details

        lstMessageCheckboxList.Columns.Add("Message ID", -1)
        lstMessageCheckboxList.Columns.Add("Date", 120)
        lstMessageCheckboxList.Columns.Add("Time", 45)
        lstMessageCheckboxList.Columns.Add("Size", 65)
        lstMessageCheckboxList.Columns.Add("From", 180)
        lstMessageCheckboxList.Columns.Add("Subject", 300)
        lstMessageCheckboxList.Items.Clear()

        Dim i As Integer
        For Each strMessageEntry In lstMessageList
            ' Entries that ParsePendingMessageList returns as Nothing are skipped, and i advances
            ' only for rows that are added.
            aryMessageEntry = ParsePendingMessageList(strMessageEntry)
            If aryMessageEntry IsNot Nothing Then
                Dim lsiListItem As ListViewItem
                lsiListItem = New ListViewItem(aryMessageEntry)
                lstMessageCheckboxList.Items.Add(lsiListItem)
                lstMessageCheckboxList.Items(i).Checked = True
                i = i + 1
            End If
        Next
    End Sub

    Public Sub CheckMessageListSecure(ByVal lstProposals As List(Of String))
        Dim astrProposalEntry() As String

        lstMessageCheckboxList.View = View.Details

        lstMessageCheckboxList.Columns.Add("Message ID", -1)
        lstMessageCheckboxList.Columns.Add("Uncompressed Size", 65)
        lstMessageCheckboxList.Columns.Add("Compressed Size", 65)

        lstMessageCheckboxList.Items.Clear()

        Dim i As Integer = 0
        For Each strProposal In lstProposals
            astrProposalEntry = FormatMessageListSecure(strProposal)
            Dim lsiListItem As New ListViewItem(astrProposalEntry)

            lstMessageCheckboxList.Items.Add(lsiListItem)
            lstMessageCheckboxList.Items(i).Checked = True

            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Splits on single spaces and returns the third to fifth tokens as ID, uncompressed size and
    ''' compressed size. For example, "x y M1 2048 900" gives {"M1","2048","900"}. The input needs
    ''' at least five tokens.
    ''' </summary>
    Private Function FormatMessageListSecure(ByVal strProposal As String) As String()
        Dim aryProposalEntry() As String

        aryProposalEntry = strProposal.Split(" "c)
        Dim aryResult() As String = {"", "", ""}
        For i As Integer = 0 To 2
            aryResult(i) = aryProposalEntry(i + 2)
        Next

        Return aryResult

    End Function


    Private Sub btnDownloadAll_Click(sender As Object, e As EventArgs)

        DialogResult = DialogResult.No

    End Sub

    ''' <summary>
    ''' A ListViewItem's Text is its first column, the message ID, so this returns the IDs of
    ''' checked rows only.
    ''' </summary>
    Public Function GetMessageDownloadList() As List(Of String)
        Dim lstMessages As List(Of String) = New List(Of String)

        For Each lsiMessage As ListViewItem In lstMessageCheckboxList.CheckedItems
            lstMessages.Add(lsiMessage.Text)
        Next

        Return lstMessages
    End Function

    ''' <summary>
    ''' Returns the IDs of every row, whether or not it is checked.
    ''' </summary>
    Public Function GetMessageList() As List(Of String)
        Dim lstMessages As List(Of String) = New List(Of String)

        For Each lsiMessage As ListViewItem In lstMessageCheckboxList.Items
            lstMessages.Add(lsiMessage.Text)
        Next

        Return lstMessages
    End Function

    Private Sub btnDownloadCheckedMessages_Click(sender As Object, e As EventArgs) Handles btnDownloadCheckedMessages.Click

        ' Setting DialogResult on a modally shown form closes it and returns this value to the
        ' caller.
        DialogResult = DialogResult.Yes

    End Sub

    ''' <summary>
    ''' True when the hold option is selected; the caller decides what happens to unchecked
    ''' messages.
    ''' </summary>
    Public Function HoldUncheckedMessages() As Boolean
        Return rbnHoldMessages.Checked

    End Function

    Public Function MessageReviewWanted() As Boolean
        Return btnDisplayMessageList.Checked

    End Function

    Private Sub btnSelectAllMessages_Click(sender As Object, e As EventArgs) Handles btnSelectAllMessages.Click

        For Each lsiMessage As ListViewItem In lstMessageCheckboxList.Items
            lsiMessage.Checked = True
        Next

    End Sub

    Private Sub btnDeselectAllMessages_Click(sender As Object, e As EventArgs) Handles btnDeselectAllMessages.Click

        For Each lsiMessage As ListViewItem In lstMessageCheckboxList.Items
            lsiMessage.Checked = False
        Next

    End Sub

    Private Sub TimeoutTimer_Tick(sender As Object, e As EventArgs) Handles tmrTimeoutTimer.Tick
        Dim intTimeoutPeriod As Double = 45
        Dim objSpan As TimeSpan
        Dim intSeconds As Integer

        objSpan = DateTime.UtcNow - objStartingTime

        ' CInt rounds to the nearest whole number. For example, 15.4 seconds elapsed gives 45 -
        ' 15.4 = 29.6, which becomes 30, so the countdown label appears. It turns red at 10
        ' seconds or less.
        intSeconds = CInt(intTimeoutPeriod - objSpan.TotalSeconds)

        If intSeconds <= 30 Then
            txtRemainingTime.Text = "Time remaining to respond: " & intSeconds.ToString & " seconds"
            If intSeconds <= 10 Then
                txtRemainingTime.ForeColor = Color.Red
            Else
                txtRemainingTime.ForeColor = Color.Black

            End If
        End If

        ' With no response by the deadline, every row is checked and the dialog returns Yes, so an
        ' unattended dialog downloads everything.
        If intSeconds <= 0 Then
            'Time's up, select everything
            For Each lsiMessage As ListViewItem In lstMessageCheckboxList.Items
                lsiMessage.Checked = True
            Next

            'Go ahead with the downloads
            DialogResult = DialogResult.Yes

        End If
    End Sub
End Class

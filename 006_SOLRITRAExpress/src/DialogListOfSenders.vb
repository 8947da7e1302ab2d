''' <summary>
''' Scans a message text for a "Date: " line followed by a "From: " line and shows each sender and
''' date found as a row in a grid. The user picks a row by double-click or the select menu, which
''' closes with OK, and the caller reads the choice through SelectedSender. Grid column widths are
''' restored from the "Session Form" INI section on Load and saved back on every close.
''' </summary>
Public Class DialogListOfSenders
    Private lstSenders As New List(Of SenderEntry)
    Public Class SenderEntry
        Public strSender As String
        Public strDate As String
    End Class
    Private strSelectedSender As String = ""
    Public Sub New(ByVal strMessage As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim strSender As String
        Dim strDate As String
        Dim intStart As Integer = 0
        Dim intEnd As Integer
        ' Each pass finds the next "Date: " and then the first "From: " after that date's line. A
        ' Date with no later From ends the scan and is dropped. For example, "Date: Mon\rFrom:
        ' SMTP:x\r" yields sender "x" with date "Mon".
        While intStart < strMessage.Length
            intStart = strMessage.IndexOf("Date: ", intStart)
            If intStart < 0 Then Exit While
            ' 6 is the length of "Date: ", so the value starts after the label and runs to the
            ' next carriage return, or to the end of the text.
            intStart = intStart + 6
            intEnd = strMessage.IndexOf(vbCr, intStart)
            If intEnd < 0 Then intEnd = strMessage.Length
            strDate = strMessage.Substring(intStart, intEnd - intStart)
            ' The From search starts at the end of the date line, so the From it finds comes after
            ' this Date.
            intStart = intEnd
            intStart = strMessage.IndexOf("From: ", intStart)
            If intStart < 0 Then Exit While
            intStart = intStart + 6
            intEnd = strMessage.IndexOf(vbCr, intStart)
            If intEnd < 0 Then intEnd = strMessage.Length
            strSender = strMessage.Substring(intStart, intEnd - intStart)
            Dim sender As New SenderEntry
            ' "SMTP:" is removed wherever it appears in the value, and the result is then trimmed.
            sender.strSender = strSender.Replace("SMTP:", "").Trim
            sender.strDate = strDate.Trim
            lstSenders.Add(sender)
        End While


    End Sub

    Private Sub DialogListOfSenders_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RestoreColumnWidths(dgvSenders, objINIFile.GetString("Session Form", "List of senders column widths", ""))
        dgvSenders.Rows.Clear()
        For Each entry As SenderEntry In lstSenders
            Dim dgr As New DataGridViewRow
            dgr.CreateCells(dgvSenders)
            ' Cell 0 holds the sender because SelectSender reads the chosen value from that
            ' column.
            dgr.Cells(0).Value = entry.strSender
            dgr.Cells(1).Value = entry.strDate
            dgvSenders.Rows.Add(dgr)
        Next
    End Sub
    Public Function SelectedSender() As String
        Return strSelectedSender
    End Function
    Private Sub mnuSelectSender_Click(sender As Object, e As EventArgs) Handles mnuSelectSender.Click
        If SelectSender() Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub dgvSenders_DoubleClick(sender As Object, e As EventArgs) Handles dgvSenders.DoubleClick
        If SelectSender() Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Uses the row of the first selected cell. When nothing usable is selected, it returns False
    ''' and leaves strSelectedSender unchanged, so the dialog stays open.
    ''' </summary>
    Private Function SelectSender() As Boolean
        If dgvSenders.SelectedCells.Count > 0 Then
            Dim intRow As Integer = dgvSenders.SelectedCells(0).RowIndex
            If intRow >= 0 Then
                strSelectedSender = dgvSenders.Rows(intRow).Cells(0).Value.ToString
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Sub mnuCancel_Click(sender As Object, e As EventArgs) Handles mnuCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DialogListOfSenders_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        objINIFile.WriteString("Session Form", "List of senders column widths", SaveColumnWidths(dgvSenders))
    End Sub
End Class
